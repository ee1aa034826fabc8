-- The example's source table in MariaDB (database drame), read as a MySQL source.
DROP TABLE IF EXISTS clienti;
CREATE TABLE clienti (codice INT, nome VARCHAR(50), citta VARCHAR(50), saldo DECIMAL(10,2));
INSERT INTO clienti VALUES
  (101, 'Rossi Mario', 'Milano', 1250.50),
  (102, 'Bianchi Anna', 'Torino', 80.00),
  (103, 'Verdi Luca', 'Roma', NULL),
  (104, 'Neri Giulia', 'Napoli', 310.25);
