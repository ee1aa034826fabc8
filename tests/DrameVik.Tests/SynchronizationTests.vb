' The synchronization job end to end, through the program's own Synchronization as FormMain drives
' it: MariaDB for the MySQL and ODBC sources, the SQL Server stand-in for the targets.

' One run over every source type that runs here, each into its own target table.
Public Class SourcesRun

    ''' <summary>
    ''' Built once by xUnit for the class fixture and shared by all SourceTests, so the job runs
    ''' once and each test only reads its own target table.
    ''' </summary>
    Public ReadOnly Run As SyncRun

    Public Sub New()
        RunMySql("DROP TABLE IF EXISTS job; CREATE TABLE job (n INT, name VARCHAR(20)); INSERT INTO job VALUES (1, 'uno'), (2, 'due'), (3, 'tre');")
        ' The SQL Server source holds 4 and 5, values the MariaDB table does not have, so rows
        ' found in mssql_t can only have come from this source; "Source" matches the ending of the
        ' MSSQL source's connection below.
        RunStandIn("DROP TABLE IF EXISTS job; CREATE TABLE job (id INTEGER PRIMARY KEY, n INT, name NVARCHAR(20)); INSERT INTO job (n, name) VALUES (4, 'quattro'), (5, 'cinque');", "Source")
        ' Each target is recreated empty, so every row found after the run was written by this
        ' run.
        For Each table As String In {"mysql_t", "odbc_t", "oracle_t", "mssql_t"}
            RunStandIn("DROP TABLE IF EXISTS " & table & "; CREATE TABLE " & table & " (id INTEGER PRIMARY KEY, n INT, name NVARCHAR(20));")
        Next
        ' A function rather than an array, so each table gets field objects of its own instead of
        ' sharing the same instances.
        Dim fields As Func(Of Synchronization.Database.Table.Field()) = Function() {NewField("n", "n", "INT"), NewField("name", "name")}
        ' False here, where the cancel test in ErrorTests passes True and expects the run to end
        ' as interrupted.
        Run = New SyncRun(False,
                          NewDatabase(Synchronization.DB_TYPE.MYSQL, MySqlSource, NewTable("job", "mysql_t", fields())),
                          NewDatabase(Synchronization.DB_TYPE.ODBC, OdbcSource, NewTable("job", "odbc_t", fields())),
                          NewDatabase(Synchronization.DB_TYPE.ORACL, OdbcSource, NewTable("job", "oracle_t", fields())),
                          NewDatabase(Synchronization.DB_TYPE.MSSQL, StandIn & "Source", NewTable("job", "mssql_t", fields())))
    End Sub

End Class

Public Class SourceTests
    Implements IClassFixture(Of SourcesRun)

    Private ReadOnly run As SyncRun

    Public Sub New(fixture As SourcesRun)
        run = fixture.Run
    End Sub

    <Fact>
    Public Sub TheJobCopiesAMySqlTableIntoTheTargetAndCompletesWithSuccess()
        Assert.Equal("Sincronizzazione completata con successo...", run.Completed)
        Assert.Equal({"1 uno", "2 due", "3 tre"}, TargetRows("mysql_t", "n", "name"))
    End Sub

    <Fact>
    Public Sub AnOdbcSourceReachesTheTarget()
        Assert.Equal({"1 uno", "2 due", "3 tre"}, TargetRows("odbc_t", "n", "name"))
    End Sub

    <Fact>
    Public Sub AnOracleSourceIsReadThroughOdbc()
        Assert.Equal({"1 uno", "2 due", "3 tre"}, TargetRows("oracle_t", "n", "name"))
    End Sub

    <Fact>
    Public Sub ASqlServerSourceReachesTheTarget()
        Assert.Equal({"4 quattro", "5 cinque"}, TargetRows("mssql_t", "n", "name"))
    End Sub

End Class

' One run over the rules that the job rests on, a table for each group.
Public Class RulesRun

    Public ReadOnly Run As SyncRun

    Public Sub New()
        ' The source rows are chosen to hit the edges checked below: 150 and -10 against an INT
        ' range, NULLs, a seven-letter text, an unreadable date, 0.5 under a minimum, and an ID
        ' column whose name is contained in PRODUCT_ID.
        RunMySql("DROP TABLE IF EXISTS conv, acc, win, flt, rel, ids;" &
                 "CREATE TABLE conv (n INT, d DECIMAL(10,2), t VARCHAR(20), dt VARCHAR(30), b INT, x DOUBLE); INSERT INTO conv VALUES (150, 12.5, 'ABCDEFG', '2024-01-05 10:00:00', 1, 2.5), (-10, NULL, NULL, 'junk', 0, 0.5);" &
                 "CREATE TABLE acc (q INT, s VARCHAR(20), f VARCHAR(20)); INSERT INTO acc VALUES (5, 'def', 'f');" &
                 "CREATE TABLE win (n INT); INSERT INTO win VALUES (1), (2), (3), (4), (5), (6);" &
                 "CREATE TABLE flt (n INT, c VARCHAR(1)); INSERT INTO flt VALUES (1, 'x'), (2, 'y'), (3, 'x');" &
                 "CREATE TABLE rel (n INT, cat VARCHAR(20)); INSERT INTO rel VALUES (1, 'fruit'), (2, 'veg');" &
                 "CREATE TABLE ids (PRODUCT_ID INT, ID INT, A VARCHAR(5), B BLOB); INSERT INTO ids VALUES (10, 20, 'a', x'0102');")
        ' The targets start with known rows where a rule works on existing data: one acc_t row to
        ' add into, ten win_t rows, four past_t rows, three flt_t rows and one cat row with id 7.
        RunStandIn("DROP TABLE IF EXISTS conv_t; DROP TABLE IF EXISTS acc_t; DROP TABLE IF EXISTS win_t; DROP TABLE IF EXISTS past_t; DROP TABLE IF EXISTS flt_t; DROP TABLE IF EXISTS rel_t; DROP TABLE IF EXISTS cat; DROP TABLE IF EXISTS ids_t;" &
                   "CREATE TABLE conv_t (id INTEGER PRIMARY KEY, n INT, d DECIMAL(10,2), t NVARCHAR(20), t2 NVARCHAR(20), dt DATETIME, b BIT, x FLOAT);" &
                   "CREATE TABLE acc_t (id INTEGER PRIMARY KEY, q INT, s NVARCHAR(50), s2 NVARCHAR(50), s6 NVARCHAR(10)); INSERT INTO acc_t VALUES (1, 7, 'abc', 'abc', 'abcde');" &
                   "CREATE TABLE win_t (id INTEGER PRIMARY KEY, n INT); INSERT INTO win_t (n) VALUES (100), (101), (102), (103), (104), (105), (106), (107), (108), (109);" &
                   "CREATE TABLE past_t (id INTEGER PRIMARY KEY, n INT); INSERT INTO past_t (n) VALUES (100), (101), (102), (103);" &
                   "CREATE TABLE flt_t (id INTEGER PRIMARY KEY, n INT, c NVARCHAR(1), g NVARCHAR(5)); INSERT INTO flt_t (n, g) VALUES (0, 'w'), (0, 'keep'), (0, 'w');" &
                   "CREATE TABLE cat (id INTEGER PRIMARY KEY, name NVARCHAR(20), active BIT); INSERT INTO cat VALUES (7, 'fruit', 1);" &
                   "CREATE TABLE rel_t (id INTEGER PRIMARY KEY, n INT, cat_id INT);" &
                   "CREATE TABLE ids_t (id INTEGER PRIMARY KEY, product_id INT, id2 INT, a NVARCHAR(5), e NVARCHAR(5), img IMAGE);")
        Dim window As Synchronization.Database.Table = NewTable("win", "win_t", NewField("n", "n", "INT"))
        ' Source rows 1 to 6: StartRead 1 skips the first and Maximum 3 takes 2, 3 and 4.
        ' StartWrite 2 keeps the first two target rows, 100 and 101, and writes after them, giving
        ' the five rows the window test expects once the surplus is gone.
        window.StartRead = 1 : window.StartWrite = 2 : window.Maximum = 3
        Dim pastTheEnd As Synchronization.Database.Table = NewTable("win", "past_t", NewField("n", "n", "INT"))
        ' StartRead 8 is past the six source rows, so nothing is read; StartWrite 1 keeps only 100
        ' of the four target rows.
        pastTheEnd.StartRead = 8 : pastTheEnd.StartWrite = 1
        Dim filters As Synchronization.Database.Table = NewTable("flt", "flt_t", NewField("n", "n", "INT"), NewField("c", "c"))
        ' The source filter passes rows 1 and 3. The target filter picks the two rows with g =
        ' 'w', so the 'keep' row is left as it was.
        filters.SourceFilter = "c = 'x'" : filters.TargetFilter = "g = 'w'"
        Dim category As Synchronization.Database.Table.Field = NewField("cat", "cat_id")
        ' 'fruit' is already in cat with id 7. 'veg' is not, so it is inserted with active True
        ' and gets id 8 as the next INTEGER PRIMARY KEY.
        category.Related = New Synchronization.Database.Table.Field.Relation With {.Table = "cat", .Filter = "", .Search = "name", .Type = "INT", .Key = "id", .NullValue = "NULL"}
        category.Related.NewRelationDefaultValues.Add(New Synchronization.Database.Table.Field.Relation.NewRelationDefaultValue With {.Target = "active", .Value = "True", .Type = "BIT"})
        Run = New SyncRun(False, NewDatabase(Synchronization.DB_TYPE.MYSQL, MySqlSource,
            NewTable("conv", "conv_t", NewField("n", "n", "INT", 0, -5, 100), NewField("d", "d", "DECIMAL", 0, 0, 10), NewField("t", "t", "NVARCHAR", 0, 0, 5),
                     NewField("t", "t2", "NVARCHAR", 0, 0, 0, "n/a"), NewField("dt", "dt", "DATETIME", 0, 0, 0, ""), NewField("b", "b", "BIT"), NewField("x", "x", "FLOAT", 0, 1)),
            NewTable("acc", "acc_t", NewField("q", "q", "INT", Synchronization.MODE_TYPE.ADD_VALUE, 0, 10), NewField("s", "s", "NVARCHAR", Synchronization.MODE_TYPE.ADD_VALUE),
                     NewField("s", "s2", "NVARCHAR", Synchronization.MODE_TYPE.STR_ROWS), NewField("f", "s6", "NVARCHAR", Synchronization.MODE_TYPE.ADD_VALUE, 0, 6)),
            window, pastTheEnd, filters,
            NewTable("rel", "rel_t", NewField("n", "n", "INT"), category),
            NewTable("ids", "ids_t", NewField("PRODUCT_ID", "product_id", "INT"), NewField("ID", "id2", "INT"), NewField("A", "a"), NewField("", "e"), NewField("B", "img", "IMAGE"))))
    End Sub

End Class

''' <summary>
''' No constructor takes the fixture, but xUnit still builds RulesRun once before these tests, and
''' that runs the job whose targets they read.
''' </summary>
Public Class RuleTests
    Implements IClassFixture(Of RulesRun)

    <Fact>
    Public Sub FieldsAreConvertedToTheirTypeWithinMinimumAndMaximumAndNullValue()
        Dim rows As String() = TargetRows("conv_t", "n", "d", "t", "t2", "b", "x")
        ' Row one: 150 is capped at 100, 12.5 at 10.00, ABCDEFG is cut to 5 letters in t but kept
        ' whole in t2, which has no maximum. Row two: -10 is raised to -5, NULL gives 0.00, an
        ' empty t and n/a in t2, and 0.5 is raised to the minimum 1.
        Assert.Equal({"100 10.00 ABCDE ABCDEFG True 2.5", "-5 0.00  n/a False 1"}, rows)
        Dim dates As String() = TargetRows("conv_t", "dt")
        Assert.Equal(New DateTime(2024, 1, 5, 10, 0, 0), CDate(dates(0)))
        ' An unreadable date becomes the time of the run.
        Assert.InRange(CDate(dates(1)), Now.AddMinutes(-10), Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub AddValueAndStrRowsAddIntoTheExistingTargetRow()
        ' q was 7 and 5 is added, giving 12, which the maximum 10 cuts to 10; the texts are joined
        ' onto the values already in the row.
        Assert.Equal({"10 abc def abc" & vbCrLf & " def"}, TargetRows("acc_t", "q", "s", "s2"))
    End Sub

    <Fact>
    Public Sub AddedTextIsCutToMaximumAsWritten()
        ' 'abcde' plus 'f' against a maximum of 6; only the length is checked, not which letters
        ' remain.
        Assert.InRange(TargetRows("acc_t", "s6")(0).Length, 1, 6)
    End Sub

    <Fact>
    Public Sub StartReadStartWriteAndMaximumPickTheWindowAndSurplusTargetRowsAreRemoved()
        Assert.Equal({"100", "101", "2", "3", "4"}, TargetRows("win_t", "n"))
        ' A StartRead past the source's last row copies nothing and empties the window.
        Assert.Equal({"100"}, TargetRows("past_t", "n"))
    End Sub

    <Fact>
    Public Sub SourceAndTargetFiltersPickTheRows()
        ' Rows with ids 1 and 3 take the source values 1 and 3, while the middle row keeps n = 0
        ' and an empty c.
        Assert.Equal({"1 x w", "0  keep", "3 x w"}, TargetRows("flt_t", "n", "c", "g"))
    End Sub

    <Fact>
    Public Sub ARelationFindsAnExistingKeyAndInsertsAMissingRelatedRowWithItsDefaults()
        Assert.Equal({"7 fruit True", "8 veg True"}, TargetRows("cat", "id", "name", "active"))
        Assert.Equal({"1 7", "2 8"}, TargetRows("rel_t", "n", "cat_id"))
    End Sub

    <Fact>
    Public Sub AnImageFieldReadsTheColumnThatItsSourceNames()
        Dim rows As New DataTable
        Call New SqlDataAdapter("SELECT img FROM ids_t;", Target).Fill(rows)
        ' The source BLOB was x'0102', so the two bytes must arrive unchanged.
        Assert.Equal(New Byte() {1, 2}, rows.Rows(0)("img"))
    End Sub

    <Fact>
    Public Sub ASourceNamedInsideAnEarlierSourceIsStillSelected()
        Assert.Equal({"10 20 a"}, TargetRows("ids_t", "product_id", "id2", "a"))
    End Sub

End Class

Public Class ErrorTests

    <Fact>
    Public Sub AMissingSourceTableIsCountedAndReportedWithTheServersMessage()
        ' The source table does not exist, so the single error must carry the name that the server
        ' puts into its message.
        Dim run As New SyncRun(False, NewDatabase(Synchronization.DB_TYPE.MYSQL, MySqlSource, NewTable("missing_table", "mysql_t", NewField("n", "n"))))
        Assert.Contains("missing_table", Assert.Single(run.Errors))
        Assert.Equal("Sincronizzazione completata con un errore...", run.Completed)
    End Sub

    <Fact>
    Public Sub CancelDuringARunEndsAsInterrupted()
        RunStandIn("DROP TABLE IF EXISTS cancel_t; CREATE TABLE cancel_t (id INTEGER PRIMARY KEY, n INT);")
        Dim run As New SyncRun(True, NewDatabase(Synchronization.DB_TYPE.MYSQL, MySqlSource, NewTable("job", "cancel_t", NewField("n", "n", "INT"))))
        Assert.Equal("Operazione interrotta...", run.Completed)
        ' The canceled run must leave the freshly emptied target without rows.
        Assert.Empty(TargetRows("cancel_t", "n"))
    End Sub

End Class

Public Class UserStartTests

    <Fact>
    Public Sub DrameVikWithAutoStartAndAutoCloseSynchronizesAndExitsByItself()
        RunMySql("DROP TABLE IF EXISTS auto; CREATE TABLE auto (n INT); INSERT INTO auto VALUES (1), (2);")
        RunStandIn("DROP TABLE IF EXISTS auto_t; CREATE TABLE auto_t (id INTEGER PRIMARY KEY, n INT);")
        ' A unique temporary folder, so the copied program does not collide with another run.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "DrameVik-" & Guid.NewGuid.ToString)
        SaveSettings(NewDatabase(Synchronization.DB_TYPE.MYSQL, MySqlSource, NewTable("auto", "auto_t", NewField("n", "n", "INT"))))
        ' Copies the folder that holds the settings file just saved, so the started program finds
        ' that settings file beside its own executable.
        My.Computer.FileSystem.CopyDirectory(IO.Path.GetDirectoryName(SettingsFile), folder)
        ' The original settings file is removed so that only the copy is left in use.
        IO.File.Delete(SettingsFile)
        Using program As Process = Process.Start("mono", """" & IO.Path.Combine(folder, "DrameVik.exe") & """ AutoStart=True AutoClose=True")
            ' Waits at most 120000 ms, two minutes. WaitForExit returns False if the program is
            ' still running by then, and the assertion fails with that message.
            Assert.True(program.WaitForExit(120000), "DrameVik did not close by itself")
        End Using
        Assert.Equal({"1", "2"}, TargetRows("auto_t", "n"))
        ' Runs only when every assertion above has passed, so a failed run leaves its folder
        ' behind.
        IO.Directory.Delete(folder, True)
    End Sub

End Class
