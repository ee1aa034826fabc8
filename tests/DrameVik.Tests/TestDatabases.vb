' The tests' databases on this machine, started by test.sh: MariaDB for the MySQL and ODBC sources,
' and the SQL Server stand-in (stubs/) for the targets and the SQL Server source.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers shared by the tests; with parallel test runs turned off by the attribute above, each
''' test can reset the same databases and settings file without another running at once.
''' </summary>
Public Module TestDatabases

    Public Const MySqlSource As String = "Server=127.0.0.1;Database=drame;Uid=drame;Pwd=drame"
    Public Const OdbcSource As String = "Driver={MariaDB Unicode};Server=127.0.0.1;Database=drame;Uid=drame;Pwd=drame"
    Public Const StandIn As String = "Data Source=127.0.0.1,1433;User ID=sa;Password=x;Initial Catalog="
    ''' <summary>
    ''' StandIn ends with an empty Initial Catalog, so appending a name, as here, picks the catalog;
    ''' RunStandIn builds its connection the same way.
    ''' </summary>
    Public Const Target As String = StandIn & "Target"

    ' Where the program keeps Sinchronizations.xml when its code runs inside the test runner.
    Public ReadOnly SettingsFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Synchronization).Assembly.Location), "Sinchronizations.xml")

    Public Sub RunMySql(sql As String)
        Using connection As New MySqlConnection(MySqlSource)
            connection.Open()
            ' Each call opens and closes its own connection, so successive statements run in
            ' separate sessions.
            Call New MySqlCommand(sql, connection).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' database defaults to Target, the catalog NewDatabase sets as every database's target.
    ''' </summary>
    Public Sub RunStandIn(sql As String, Optional database As String = "Target")
        Using connection As New SqlConnection(StandIn & database)
            connection.Open()
            Call New SqlCommand(sql, connection).ExecuteNonQuery()
        End Using
    End Sub

    ' The target table's rows in key order, each as its columns' texts joined by spaces.
    Public Function TargetRows(table As String, ParamArray columns As String()) As String()
        Dim rows As New DataTable
        ' The table must have an id column for the ORDER BY; the adapter opens and closes the
        ' connection from the string itself.
        Call New SqlDataAdapter("SELECT * FROM " & table & " ORDER BY id;", Target).Fill(rows)
        ' For columns "id" and "name" and a row 1, Ann this gives "1 Ann"; a DBNull name becomes
        ' an empty text, giving "1 ".
        Return rows.Rows.Cast(Of DataRow).Select(Function(row) String.Join(" ", columns.Select(Function(column) row(column).ToString))).ToArray
    End Function

    ''' <summary>
    ''' The defaults make a plain NVARCHAR field with mode 0, zero bounds and the text NULL as its
    ''' null value, so tests pass only what they check.
    ''' </summary>
    Public Function NewField(source As String, target As String, Optional type As String = "NVARCHAR", Optional mode As Integer = 0, Optional minimum As Double = 0, Optional maximum As Double = 0, Optional nullValue As String = "NULL") As Synchronization.Database.Table.Field
        Return New Synchronization.Database.Table.Field With {.Source = source, .Target = target, .Type = type, .Mode = mode, .Minimum = minimum, .Maximum = maximum, .NullValue = nullValue}
    End Function

    Public Function NewTable(source As String, target As String, ParamArray fields As Synchronization.Database.Table.Field()) As Synchronization.Database.Table
        ' Both filters are set to empty texts rather than left unset.
        Dim table As New Synchronization.Database.Table With {.Source = source, .Target = target, .SourceFilter = "", .TargetFilter = ""}
        table.Fields.AddRange(fields)
        Return table
    End Function

    Public Function NewDatabase(type As Synchronization.DB_TYPE, source As String, ParamArray tables As Synchronization.Database.Table()) As Synchronization.Database
        ' Every database built here writes to Target, whatever its source.
        Dim database As New Synchronization.Database With {.Source = source, .Target = Target, .Type = type}
        database.Tables.AddRange(tables)
        Return database
    End Function

    Public Sub SaveSettings(ParamArray databases As Synchronization.Database())
        ' The given databases become the whole synchronization list stored by the program's own
        ' Save.
        Call New Synchronization With {.Synchronizations = databases.ToList}.Save()
    End Sub

End Module

' One run as FormMain drives it: Start, then wait for ProgressCompleted.
Public Class SyncRun

    ''' <summary>
    ''' Holds each ProgressError message in the order the events arrive.
    ''' </summary>
    Public ReadOnly Errors As New List(Of String)
    ''' <summary>
    ''' Stays Nothing if ProgressCompleted does not fire within the wait.
    ''' </summary>
    Public Completed As String

    Public Sub New(cancel As Boolean, ParamArray databases As Synchronization.Database())
        Dim synchronizer As New Synchronization With {.Synchronizations = databases.ToList}
        Dim done As New Threading.ManualResetEvent(False)
        AddHandler synchronizer.ProgressError, Sub(percent, message) Errors.Add(message)
        AddHandler synchronizer.ProgressCompleted, Sub(percent, message)
                                                       Completed = message
                                                       done.Set()
                                                   End Sub
        ' With cancel set, Cancel is called at the first progress report and again at each later
        ' one.
        If cancel Then AddHandler synchronizer.ProgressChanged, Sub(percent, message) synchronizer.Cancel()
        synchronizer.Start()
        ' The constructor blocks until completion or five minutes; the wait's result is ignored,
        ' so on a timeout it returns normally and Completed stays Nothing.
        done.WaitOne(TimeSpan.FromMinutes(5))
    End Sub

End Class
