-- The example's target table in the SQL Server stand-in (SQLite file data/Example.db).
DROP TABLE IF EXISTS Clienti;
CREATE TABLE Clienti (id INTEGER PRIMARY KEY, codice INT, nome NVARCHAR(50), citta NVARCHAR(50), saldo DECIMAL(10,2));
INSERT INTO Clienti (codice, nome, citta, saldo) VALUES (101, 'Rossi M.', 'Milano', 0);
