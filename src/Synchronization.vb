' Loads, edits, saves and runs a set of data copy jobs, each reading columns from a source
' database through one of several ADO.NET providers and writing them into tables of a SQL Server
' target. The constructor rebuilds the nested Database, Table, Field, Relation and default-value
' objects from an XML file beside the executable. Save flattens them back into five linked tables
' of the same file, and the Synchronizations property exposes the list both work on. Start runs
' StartAsync on a background thread, which walks every database and table, converts each value by
' its field type and mode, resolves lookup keys and reports through the three progress events.
' Cancel and Active share the hasStopped and syncInProgress flags with that worker, which polls
' the first between steps.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports System.Data.Odbc
Public Class Synchronization

    ''' <summary>
    ''' Rebuilds the job list from the five tables Save writes. A child row points to its parent by
    ''' an index counted over the whole parent table, so each level scans every row of its child
    ''' table and keeps those whose index column equals the current parent index. A missing file, or
    ''' a file without a Databases table, leaves the list empty.
    ''' </summary>
    Public Sub New()

        ' The same path Save writes, so a save followed by a new instance reads back what was
        ' saved.
        Dim str_app_path As String = My.Application.Info.DirectoryPath & "\Sinchronizations.xml"
        Dim dataSet As New DataSet

        ' ReadSchema applies the schema Save embeds, so the Int32 and Double columns come back
        ' typed rather than as plain text.
        If My.Computer.FileSystem.FileExists(str_app_path) Then
            dataSet.ReadXml(str_app_path, XmlReadMode.ReadSchema)
        End If

        If dataSet.Tables.Contains("Databases") Then
            Dim databaseRows As New BindingSource(dataSet, "Databases")
            For databaseIndex As Integer = 0 To databaseRows.Count - 1
                Dim dataRow As DataRowView = databaseRows.Item(databaseIndex)
                Dim newDatabase As New Synchronization.Database
                newDatabase.Source = dataRow.Item("Source").ToString
                newDatabase.Target = dataRow.Item("Target").ToString
                ' A missing Type leaves 0, which is DB_TYPE.MSSQL, so such a database is read
                ' through SqlClient.
                newDatabase.Type = 0
                If dataRow.Item("Type") IsNot DBNull.Value Then
                    newDatabase.Type = dataRow.Item("Type")
                End If

                If dataSet.Tables.Contains("Tables") Then
                    Dim tables As New BindingSource(dataSet, "Tables")
                    For tableIndex As Integer = 0 To tables.Count - 1
                        Dim dataRow2 As DataRowView = tables.Item(tableIndex)
                        ' Rows with no Database value are never attached. Example: with two
                        ' database rows, a Tables row whose Database is 1 belongs to the second
                        ' database, wherever it stands in the Tables table.
                        If dataRow2.Item("Database") IsNot DBNull.Value AndAlso CInt(dataRow2.Item("Database")) = databaseIndex Then
                            Dim newTable As New Synchronization.Database.Table
                            newTable.Source = dataRow2.Item("Source").ToString
                            newTable.Target = dataRow2.Item("Target").ToString
                            newTable.SourceFilter = dataRow2.Item("SourceFilter").ToString
                            newTable.TargetFilter = dataRow2.Item("TargetFilter").ToString
                            ' Missing numeric settings default to 0: Mode 0 is
                            ' MODE_TYPE.OVERWRITE, and StartRead, StartWrite and Maximum at 0 mean
                            ' no offsets and no record cap in StartAsync.
                            newTable.Mode = 0
                            If dataRow2.Item("Mode") IsNot DBNull.Value Then
                                newTable.Mode = dataRow2.Item("Mode")
                            End If
                            newTable.StartRead = 0
                            If dataRow2.Item("StartRead") IsNot DBNull.Value Then
                                newTable.StartRead = dataRow2.Item("StartRead")
                            End If
                            newTable.StartWrite = 0
                            If dataRow2.Item("StartWrite") IsNot DBNull.Value Then
                                newTable.StartWrite = dataRow2.Item("StartWrite")
                            End If
                            newTable.Maximum = 0
                            If dataRow2.Item("Maximum") IsNot DBNull.Value Then
                                newTable.Maximum = dataRow2.Item("Maximum")
                            End If

                            If dataSet.Tables.Contains("Fields") Then
                                Dim fields As New BindingSource(dataSet, "Fields")
                                For fieldIndex As Integer = 0 To fields.Count - 1
                                    Dim dataRow3 As DataRowView = fields.Item(fieldIndex)
                                    ' Table holds an index over the whole Tables table, so it is
                                    ' compared with tableIndex and not with a position inside the
                                    ' current database.
                                    If dataRow3.Item("Table") IsNot DBNull.Value AndAlso CInt(dataRow3.Item("Table")) = tableIndex Then
                                        Dim newField As New Synchronization.Database.Table.Field
                                        newField.Source = dataRow3.Item("Source").ToString
                                        newField.Target = dataRow3.Item("Target").ToString
                                        newField.Mode = 0
                                        If dataRow3.Item("Mode") IsNot DBNull.Value Then
                                            newField.Mode = dataRow3.Item("Mode")
                                        End If
                                        ' A missing or unrecognised Type falls back to "NVARCHAR".
                                        newField.Type = VAR_TYPE_NAMES(VAR_TYPE.VCHAR)
                                        If VAR_TYPE_NAMES.Contains(dataRow3.Item("Type").ToString) Then
                                            newField.Type = dataRow3.Item("Type").ToString
                                        End If
                                        ' Minimum and Maximum left at 0 switch off clamping and,
                                        ' for NVARCHAR, truncation in StartAsync.
                                        newField.Minimum = 0
                                        If dataRow3.Item("Minimum") IsNot DBNull.Value Then
                                            newField.Minimum = dataRow3.Item("Minimum")
                                        End If
                                        newField.Maximum = 0
                                        If dataRow3.Item("Maximum") IsNot DBNull.Value Then
                                            newField.Maximum = dataRow3.Item("Maximum")
                                        End If
                                        ' The default is the literal "NULL", which StartAsync
                                        ' turns into DBNull when the source value prints as an
                                        ' empty string.
                                        newField.NullValue = "NULL"
                                        If dataRow3.Item("NullValue") IsNot DBNull.Value Then
                                            newField.NullValue = dataRow3.Item("NullValue").ToString
                                        End If

                                        If dataSet.Tables.Contains("Relations") Then
                                            Dim relations As New BindingSource(dataSet, "Relations")
                                            For relationIndex As Integer = 0 To relations.Count - 1
                                                Dim dataRow4 As DataRowView = relations.Item(relationIndex)
                                                ' Field is an index across the whole Fields table.
                                                ' If several relation rows point to the same field,
                                                ' each one replaces the previous in Related, so the
                                                ' last matching row wins.
                                                If dataRow4.Item("Field") IsNot DBNull.Value AndAlso CInt(dataRow4.Item("Field")) = fieldIndex Then
                                                    Dim newRelation As New Synchronization.Database.Table.Field.Relation
                                                    newRelation.Table = dataRow4.Item("Table").ToString
                                                    newRelation.Filter = dataRow4.Item("Filter").ToString
                                                    newRelation.Search = dataRow4.Item("Search").ToString
                                                    newRelation.Type = dataRow4.Item("Type").ToString
                                                    newRelation.Key = dataRow4.Item("Key").ToString
                                                    newRelation.NullValue = "NULL"
                                                    If dataRow4.Item("NullValue") IsNot DBNull.Value Then
                                                        newRelation.NullValue = dataRow4.Item("NullValue").ToString
                                                    End If

                                                    ' Default values attach by relationIndex, again
                                                    ' counted over the whole Relations table, and all
                                                    ' matching rows are kept in file order.
                                                    If dataSet.Tables.Contains("NewRelationDefaultValues") Then
                                                        Dim newRelationDefaultValues As New BindingSource(dataSet, "NewRelationDefaultValues")
                                                        For relationDefaultValuesIndex As Integer = 0 To newRelationDefaultValues.Count - 1
                                                            Dim dataRow5 As DataRowView = newRelationDefaultValues.Item(relationDefaultValuesIndex)
                                                            If dataRow5.Item("Relation") IsNot DBNull.Value AndAlso CInt(dataRow5.Item("Relation")) = relationIndex Then
                                                                Dim newNewRelationDefaultValue As New Synchronization.Database.Table.Field.Relation.NewRelationDefaultValue
                                                                newNewRelationDefaultValue.Target = dataRow5.Item("Target").ToString
                                                                newNewRelationDefaultValue.Value = dataRow5.Item("Value").ToString
                                                                newNewRelationDefaultValue.Type = dataRow5.Item("Type").ToString
                                                                newRelation.NewRelationDefaultValues.Add(newNewRelationDefaultValue)
                                                            End If
                                                        Next
                                                    End If

                                                    newField.Related = newRelation
                                                End If
                                            Next
                                        End If

                                        newTable.Fields.Add(newField)
                                    End If
                                Next
                            End If

                            ' A table left with no fields is not kept, so it disappears from the
                            ' file at the next Save.
                            If newTable.Fields.Count > 0 Then
                                newDatabase.Tables.Add(newTable)
                            End If
                        End If
                    Next
                End If

                ' Likewise a database whose tables were all dropped is not added and is lost at
                ' the next Save.
                If newDatabase.Tables.Count > 0 Then
                    Databases.Add(newDatabase)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Writes the current list to the same file, replacing it. Rows of each level are appended in
    ''' list order and carry the position of their parent row counted across the whole parent table,
    ''' which is the scheme the constructor reads back.
    ''' </summary>
    Public Sub Save()

        Dim str_app_path As String = My.Application.Info.DirectoryPath & "\Sinchronizations.xml"
        Dim dataSet As New DataSet("Sinchronizations")

        ' Table and column names here must match the names the constructor reads; the declared
        ' types go into the embedded schema.
        dataSet.Tables.AddRange(New DataTable() {New DataTable("Databases"), New DataTable("Tables"), New DataTable("Fields"), New DataTable("Relations"), New DataTable("NewRelationDefaultValues")})
        dataSet.Tables("Databases").Columns.AddRange(New DataColumn() {New DataColumn("Source", System.Type.GetType("System.String")), New DataColumn("Target", System.Type.GetType("System.String")), New DataColumn("Type", System.Type.GetType("System.Int32"))})
        dataSet.Tables("Tables").Columns.AddRange(New DataColumn() {New DataColumn("Database", System.Type.GetType("System.Int32")), New DataColumn("Source", System.Type.GetType("System.String")), New DataColumn("Target", System.Type.GetType("System.String")), New DataColumn("SourceFilter", System.Type.GetType("System.String")), New DataColumn("TargetFilter", System.Type.GetType("System.String")), New DataColumn("Mode", System.Type.GetType("System.Int32")), New DataColumn("StartRead", System.Type.GetType("System.Int32")), New DataColumn("StartWrite", System.Type.GetType("System.Int32")), New DataColumn("Maximum", System.Type.GetType("System.Int32"))})
        dataSet.Tables("Fields").Columns.AddRange(New DataColumn() {New DataColumn("Table", System.Type.GetType("System.Int32")), New DataColumn("Source", System.Type.GetType("System.String")), New DataColumn("Target", System.Type.GetType("System.String")), New DataColumn("Mode", System.Type.GetType("System.Int32")), New DataColumn("Type", System.Type.GetType("System.String")), New DataColumn("Minimum", System.Type.GetType("System.Double")), New DataColumn("Maximum", System.Type.GetType("System.Double")), New DataColumn("NullValue", System.Type.GetType("System.String"))})
        dataSet.Tables("Relations").Columns.AddRange(New DataColumn() {New DataColumn("Field", System.Type.GetType("System.Int32")), New DataColumn("Table", System.Type.GetType("System.String")), New DataColumn("Filter", System.Type.GetType("System.String")), New DataColumn("Search", System.Type.GetType("System.String")), New DataColumn("Type", System.Type.GetType("System.String")), New DataColumn("Key", System.Type.GetType("System.String")), New DataColumn("NullValue", System.Type.GetType("System.String"))})
        dataSet.Tables("NewRelationDefaultValues").Columns.AddRange(New DataColumn() {New DataColumn("Relation", System.Type.GetType("System.Int32")), New DataColumn("Target", System.Type.GetType("System.String")), New DataColumn("Value", System.Type.GetType("System.String")), New DataColumn("Type", System.Type.GetType("System.String"))})

        ' Each level gets a fresh BindingSource over the same DataTable, so its Count reports
        ' every row added so far, not only those of the current parent.
        For i As Integer = 0 To Databases.Count - 1

            Dim databaseRows As New BindingSource(dataSet, "Databases")
            Dim dataRow As DataRowView = databaseRows.AddNew()
            dataRow.Item("Source") = Databases(i).Source
            dataRow.Item("Target") = Databases(i).Target
            dataRow.Item("Type") = Databases(i).Type
            ' EndEdit commits the added row to the DataTable before the next level reads its
            ' position from Count.
            dataRow.EndEdit()

            For j As Integer = 0 To Databases(i).Tables.Count - 1
                Dim tables As New BindingSource(dataSet, "Tables")
                Dim dataRow2 As DataRowView = tables.AddNew()
                ' Every database in the list is written, so the loop index i equals this row's
                ' position in the Databases table, the value the constructor compares with
                ' databaseIndex.
                dataRow2.Item("Database") = i
                dataRow2.Item("Source") = Databases(i).Tables(j).Source
                dataRow2.Item("Target") = Databases(i).Tables(j).Target
                dataRow2.Item("SourceFilter") = Databases(i).Tables(j).SourceFilter
                dataRow2.Item("TargetFilter") = Databases(i).Tables(j).TargetFilter
                dataRow2.Item("Mode") = Databases(i).Tables(j).Mode
                dataRow2.Item("StartRead") = Databases(i).Tables(j).StartRead
                dataRow2.Item("StartWrite") = Databases(i).Tables(j).StartWrite
                dataRow2.Item("Maximum") = Databases(i).Tables(j).Maximum
                dataRow2.EndEdit()

                For k As Integer = 0 To Databases(i).Tables(j).Fields.Count - 1
                    Dim fields As New BindingSource(dataSet, "Fields")
                    Dim dataRow3 As DataRowView = fields.AddNew()
                    ' After EndEdit the new row is the last of the whole "Tables" table, so Count - 1
                    ' is its index. This makes the stored "Table" value a file-wide index, which
                    ' matches how the constructor compares it with tableIndex. For example, if
                    ' database 0 has two tables, the first table of database 1 is stored as Table
                    ' index 2.
                    dataRow3.Item("Table") = tables.Count - 1
                    dataRow3.Item("Source") = Databases(i).Tables(j).Fields(k).Source
                    dataRow3.Item("Target") = Databases(i).Tables(j).Fields(k).Target
                    dataRow3.Item("Mode") = Databases(i).Tables(j).Fields(k).Mode
                    dataRow3.Item("Type") = Databases(i).Tables(j).Fields(k).Type
                    dataRow3.Item("Minimum") = Databases(i).Tables(j).Fields(k).Minimum
                    dataRow3.Item("Maximum") = Databases(i).Tables(j).Fields(k).Maximum
                    dataRow3.Item("NullValue") = Databases(i).Tables(j).Fields(k).NullValue
                    dataRow3.EndEdit()

                    ' Only a field with a Related object gets a Relations row; its Field value is
                    ' the file-wide index of the Fields row just added, found through fields.Count
                    ' - 1.
                    If Databases(i).Tables(j).Fields(k).Related IsNot Nothing Then
                        Dim relations As New BindingSource(dataSet, "Relations")
                        Dim dataRow4 As DataRowView = relations.AddNew()
                        dataRow4.Item("Field") = fields.Count - 1
                        dataRow4.Item("Table") = Databases(i).Tables(j).Fields(k).Related.Table
                        dataRow4.Item("Filter") = Databases(i).Tables(j).Fields(k).Related.Filter
                        dataRow4.Item("Search") = Databases(i).Tables(j).Fields(k).Related.Search
                        dataRow4.Item("Type") = Databases(i).Tables(j).Fields(k).Related.Type
                        dataRow4.Item("Key") = Databases(i).Tables(j).Fields(k).Related.Key
                        dataRow4.Item("NullValue") = Databases(i).Tables(j).Fields(k).Related.NullValue
                        dataRow4.EndEdit()

                        For z As Integer = 0 To Databases(i).Tables(j).Fields(k).Related.NewRelationDefaultValues.Count - 1
                            Dim newRelationDefaultValues As New BindingSource(dataSet, "NewRelationDefaultValues")
                            Dim dataRow5 As DataRowView = newRelationDefaultValues.AddNew()
                            ' The file-wide index of the Relations row just committed, which the
                            ' constructor compares with relationIndex.
                            dataRow5.Item("Relation") = relations.Count - 1
                            dataRow5.Item("Target") = Databases(i).Tables(j).Fields(k).Related.NewRelationDefaultValues(z).Target
                            dataRow5.Item("Value") = Databases(i).Tables(j).Fields(k).Related.NewRelationDefaultValues(z).Value
                            dataRow5.Item("Type") = Databases(i).Tables(j).Fields(k).Related.NewRelationDefaultValues(z).Type
                            dataRow5.EndEdit()
                        Next
                    End If

                Next

            Next

        Next

        ' WriteSchema embeds the column types the constructor's ReadSchema relies on; the file is
        ' overwritten each time.
        dataSet.WriteXml(str_app_path, XmlWriteMode.WriteSchema)

    End Sub
#Region "Events"

    ''' <summary>
    ''' One source database and its target. Source and Target are used as connection strings, Source
    ''' with the provider chosen by Type (a DB_TYPE value) and Target always with SqlClient.
    ''' </summary>
    Public Class Database
        Property Source As String
        Property Target As String
        Property Type As Integer
        ''' <summary>
        ''' Created empty, so the loader and the worker can add and loop without a null check.
        ''' </summary>
        Property Tables As New List(Of Table)

        ''' <summary>
        ''' Source and Target are table names placed after FROM; the two filters are BindingSource
        ''' filter expressions applied in memory after the whole table is read.
        ''' </summary>
        Class Table
            Property Source As String
            Property Target As String
            Property SourceFilter As String
            Property TargetFilter As String
            Property Mode As Integer
            ''' <summary>
            ''' StartRead is the first position copied from the filtered source rows, StartWrite the
            ''' first position overwritten in the filtered target rows.
            ''' </summary>
            Property StartRead As Integer
            Property StartWrite As Integer
            ''' <summary>
            ''' Caps how many records are copied when positive; 0 copies everything from StartRead
            ''' on.
            ''' </summary>
            Property Maximum As Integer
            Property Fields As New List(Of Field)

            ''' <summary>
            ''' Source names a source column that is also added to the SELECT list, Target the
            ''' destination column; Type holds one of the VAR_TYPE_NAMES strings, not a VAR_TYPE
            ''' value.
            ''' </summary>
            Class Field
                Property Source As String
                Property Target As String
                Property Mode As Integer
                Property Type As String
                ''' <summary>
                ''' Bounds for numeric types and, through Maximum, the character limit for NVARCHAR;
                ''' a bound of 0 is off.
                ''' </summary>
                Property Minimum As Double
                Property Maximum As Double
                Property NullValue As String
                ''' <summary>
                ''' When set, the field writes a key looked up in another target table instead of
                ''' the converted source value.
                ''' </summary>
                Property Related As Relation


                ''' <summary>
                ''' Table is read through the target connection; Search is the column matched
                ''' against the source value, Key the column whose value is written, Type the
                ''' VAR_TYPE_NAMES name the key is converted to, and Filter narrows the rows
                ''' searched.
                ''' </summary>
                Class Relation
                    Property Table As String
                    Property Filter As String
                    Property Search As String
                    Property Type As String
                    Property Key As String
                    Property NullValue As String
                    ''' <summary>
                    ''' Used only when no row matches: they fill the row then inserted into the
                    ''' related table. With none, an unmatched value gets no key.
                    ''' </summary>
                    Property NewRelationDefaultValues As New List(Of NewRelationDefaultValue)

                    ''' <summary>
                    ''' One column value for such a new row; Value is text converted according to
                    ''' Type at insert time.
                    ''' </summary>
                    Class NewRelationDefaultValue
                        Property Target As String
                        Property Value As String
                        Property Type As String
                    End Class
                End Class
            End Class
        End Class
    End Class

    ''' <summary>
    ''' The order matches DB_TYPE_NAMES, which is indexed by these values. MDAC and EXCEL read
    ''' through OLE DB, ORACL and ODBC through ODBC.
    ''' </summary>
    Enum DB_TYPE As Integer
        MSSQL
        MDAC
        EXCEL
        MYSQL
        ORACL
        ODBC
    End Enum

    ''' <summary>
    ''' OVERWRITE replaces the target value; any other mode merges with it by type, and STR_ROWS
    ''' also puts a line break before appended text.
    ''' </summary>
    Enum MODE_TYPE As Integer
        OVERWRITE
        ADD_VALUE
        STR_ROWS
    End Enum

    ''' <summary>
    ''' Indexes into VAR_TYPE_NAMES. Fields store the name string, so reordering either list changes
    ''' which conversion a stored type gets.
    ''' </summary>
    Enum VAR_TYPE As Integer
        BIT
        INT
        DEC
        REAL
        FLOAT
        VCHAR
        DATETIME
        IMAGE
        UNKNOWN
    End Enum

    ''' <summary>
    ''' All three are raised from StartAsync with the last reported percentage and a message, so
    ''' handlers run on the worker thread, not on the thread that called Start.
    ''' </summary>
    Public Event ProgressError(ByVal percent As Decimal, ByVal message As String)
    Public Event ProgressChanged(ByVal percent As Decimal, ByVal message As String)
    ''' <summary>
    ''' Raised once at the end of every run, whether it finished, was cancelled or failed.
    ''' </summary>
    Public Event ProgressCompleted(ByVal percent As Decimal, ByVal message As String)


#End Region

    ''' <summary>
    ''' User-facing status texts; the {0} placeholders are filled by String.Format with a database
    ''' type name, table names, a record count or the error count.
    ''' </summary>
    Private Const MSG_COMPLETED As String = "Sincronizzazione completata"
    Private Const MSG_SUCCESS As String = "con successo"
    Private Const MSG_WITH_ERROR As String = "con un errore"
    Private Const MSG_WITH_ERRORS As String = "con {0} errori"
    Private Const MSG_CONNECTING As String = "Connessione al database {0} in corso...  Attendere..."
    Private Const MSG_TABLES As String = "Sincronizzo la tabella '{0}' con la tabella '{1}'..."
    Private Const MSG_SYNC_TABLE As String = "Sincronizzazione tabella {0}..."
    Private Const MSG_RECORD_COPY As String = "{0} record copiati..."
    Private Const MSG_RECORD_DELETE As String = "Rimozione dei record eliminati...  Attendere..."
    Private Const MSG_SAVING_DATA As String = "Salvataggio dati in corso..."
    Private Const MSG_CANCELLED As String = "Operazione interrotta..."

    ''' <summary>
    ''' Indexed by DB_TYPE, so the order must follow that enum.
    ''' </summary>
    Public Shared ReadOnly DB_TYPE_NAMES As String() = {"SQL Server", "ACCESS", "EXCEL", "MySQL", "ORACLE", "ODBC"}
    ''' <summary>
    ''' The constructor accepts only these strings as a field type, and every type branch in
    ''' StartAsync compares against them.
    ''' </summary>
    Public Shared ReadOnly VAR_TYPE_NAMES As String() = {"BIT", "INT", "DECIMAL", "REAL", "FLOAT", "NVARCHAR", "DATETIME", "IMAGE", "UNKNOWN"}

    ''' <summary>
    ''' The list the constructor fills, Save writes and StartAsync walks.
    ''' </summary>
    Private Databases As New List(Of Synchronization.Database)
    ''' <summary>
    ''' Returns and replaces that same list object, so edits made through it change what Save writes
    ''' and what the worker reads, including during a run.
    ''' </summary>
    Public Property Synchronizations As List(Of Synchronization.Database)
        Get
            Return Databases
        End Get
        Set(value As List(Of Synchronization.Database))
            Databases = value
        End Set
    End Property

    ''' <summary>
    ''' Set to False by Start and to True by Cancel or by the worker's outer error handler; the
    ''' worker polls it between databases, tables, records and deletions.
    ''' </summary>
    Private hasStopped As Boolean
    Private syncInProgress As Boolean

    ''' <summary>
    ''' True from the moment the worker starts until it finishes, just before ProgressCompleted is
    ''' raised.
    ''' </summary>
    Public ReadOnly Property Active As Boolean
        Get
            Return syncInProgress
        End Get
    End Property

    ''' <summary>
    ''' Returns at once; all work and every progress event happen on the new thread.
    ''' </summary>
    Public Sub Start()

        Dim updateThread As New Threading.Thread(AddressOf StartAsync)
        ' A background thread does not keep the process alive, so closing the application ends a
        ' run in progress.
        updateThread.IsBackground = True
        ' Reset before the thread starts so a Cancel from an earlier run does not stop this one.
        hasStopped = False
        updateThread.Start()

    End Sub

    ''' <summary>
    ''' Only raises the flag; the worker stops at its next check, so a fill, lookup or Update
    ''' already under way finishes first. A table interrupted while copying is not saved, because
    ''' its final Update is skipped once the flag is set.
    ''' </summary>
    Public Sub Cancel()
        hasStopped = True
    End Sub

    ''' <summary>
    ''' Runs one full pass. For each table it reads the listed source columns into memory, loads the
    ''' whole target table, pairs filtered source and target rows by position, converts and writes
    ''' each field, removes surplus target rows and sends all changes with one adapter Update.
    ''' Errors in a field, record or table are counted and the pass goes on; an error outside those
    ''' ends it as cancelled.
    ''' </summary>
    Private Sub StartAsync()

        syncInProgress = True

        Dim progress As Decimal
        ' Counts field, record and table failures for the closing message.
        Dim _cnt_errors As Integer
        Dim message As String = ""
        Try

            For i As Integer = 0 To Databases.Count - 1

                If hasStopped Then
                    Exit For
                End If

                For j As Integer = 0 To Databases.Item(i).Tables.Count - 1

                    If hasStopped Then
                        Exit For
                    End If

                    ' Builds the SELECT list from distinct, non-empty Source names. Wrapping both
                    ' sides in ", " matches whole names only: with field_list "ID, Name", ", ID,
                    ' Name, " contains ", Name, " but not ", Nam, ".
                    Dim field_list As String = String.Empty
                    For z As Integer = 0 To Databases.Item(i).Tables.Item(j).Fields.Count - 1
                        If Databases.Item(i).Tables.Item(j).Fields.Item(z).Source <> String.Empty AndAlso (", " & field_list & ", ").Contains(", " & Databases.Item(i).Tables.Item(j).Fields.Item(z).Source & ", ") = False Then
                            If field_list <> String.Empty Then
                                field_list &= ", "
                            End If
                            field_list &= Databases.Item(i).Tables.Item(j).Fields.Item(z).Source
                        End If
                    Next

                    ' A table whose fields all have an empty Source is skipped without reading or
                    ' writing anything.
                    If hasStopped = False And field_list <> String.Empty Then
                        Try

                            progress = Decimal.Zero

                            ' progress holds the last reported percentage and restarts at zero for
                            ' each table.
                            RaiseEvent ProgressChanged(progress, String.Format(MSG_CONNECTING, DB_TYPE_NAMES(Databases.Item(i).Type)))
                            ' Start of the connect-and-read phase, used below to pad it to at
                            ' least 4000 ms.
                            Dim dbStartTime As DateTime = Now
                            Dim full_table As New DataTable
                            ' Each branch fills full_table the same way, differing only in the
                            ' provider classes chosen by the database Type.
                            Select Case Databases.Item(i).Type
                                Case DB_TYPE.MSSQL
                                    Dim db_connection As New SqlConnection(Databases.Item(i).Source)
                                    Dim full_table_adapter As New SqlDataAdapter("SELECT " & field_list & " FROM " & Databases.Item(i).Tables.Item(j).Source & ";", db_connection)
                                    ' Fill opens the connection when needed and reads the whole
                                    ' source table; SourceFilter is applied only afterwards, in
                                    ' memory.
                                    full_table_adapter.Fill(full_table)
                                    db_connection.Close()

                                Case DB_TYPE.MDAC
                                    Dim db_connection As New OleDbConnection(Databases.Item(i).Source)
                                    Dim full_table_adapter As New OleDbDataAdapter("SELECT " & field_list & " FROM " & Databases.Item(i).Tables.Item(j).Source & ";", db_connection)
                                    full_table_adapter.Fill(full_table)
                                    db_connection.Close()

                                Case DB_TYPE.EXCEL
                                    Dim db_connection As New OleDbConnection(Databases.Item(i).Source)
                                    Dim full_table_adapter As New OleDbDataAdapter("SELECT " & field_list & " FROM " & Databases.Item(i).Tables.Item(j).Source & ";", db_connection)
                                    full_table_adapter.Fill(full_table)
                                    db_connection.Close()

                                Case DB_TYPE.MYSQL
                                    Dim db_connection As New MySqlConnection(Databases.Item(i).Source)
                                    Dim full_table_adapter As New MySqlDataAdapter("SELECT " & field_list & " FROM " & Databases.Item(i).Tables.Item(j).Source & ";", db_connection)
                                    full_table_adapter.Fill(full_table)
                                    db_connection.Close()

                                Case DB_TYPE.ORACL
                                    Dim db_connection As New OdbcConnection(Databases.Item(i).Source)
                                    Dim full_table_adapter As New OdbcDataAdapter("SELECT " & field_list & " FROM " & Databases.Item(i).Tables.Item(j).Source & ";", db_connection)
                                    full_table_adapter.Fill(full_table)
                                    db_connection.Close()

                                Case DB_TYPE.ODBC
                                    Dim db_connection As New OdbcConnection(Databases.Item(i).Source)
                                    Dim full_table_adapter As New OdbcDataAdapter("SELECT " & field_list & " FROM " & Databases.Item(i).Tables.Item(j).Source & ";", db_connection)
                                    full_table_adapter.Fill(full_table)
                                    db_connection.Close()

                            End Select

                            If hasStopped = False Then
                                Dim bindingSource1 As New BindingSource()
                                bindingSource1.DataSource = full_table
                                ' The filter uses DataView expression syntax on the loaded rows,
                                ' and every position used below counts only the rows that pass it.
                                bindingSource1.Filter = Databases.Item(i).Tables.Item(j).SourceFilter

                                ' This target connection also serves the relation lookups and
                                ' inserts further down.
                                Dim sql_connection As New SqlConnection(Databases.Item(i).Target)
                                ' SELECT * keeps every target column so the command builder can
                                ' generate the insert, update and delete commands; update and
                                ' delete generation needs a primary key or unique column in the
                                ' result.
                                Dim sql_table_adapter As New SqlDataAdapter("SELECT * FROM " & Databases.Item(i).Tables.Item(j).Target & ";", sql_connection)
                                Dim sql_table As New DataTable
                                sql_table_adapter.Fill(sql_table)
                                Dim bindingSource2 As New BindingSource()
                                bindingSource2.DataSource = sql_table
                                bindingSource2.Filter = Databases.Item(i).Tables.Item(j).TargetFilter

                                Dim startRead As Integer = Databases.Item(i).Tables.Item(j).StartRead
                                Dim startWrite As Integer = Databases.Item(i).Tables.Item(j).StartWrite
                                Dim records_cnt As Integer
                                ' Maximum caps the number of records only when it is positive and
                                ' smaller than what is available. Example: 120 filtered source
                                ' rows with StartRead 20 give 50 when Maximum is 50 and 100 when
                                ' Maximum is 0. A StartRead past the last row gives 0.
                                If Databases.Item(i).Tables.Item(j).Maximum > 0 And Databases.Item(i).Tables.Item(j).Maximum < bindingSource1.Count - startRead Then
                                    records_cnt = Databases.Item(i).Tables.Item(j).Maximum
                                Else
                                    records_cnt = Math.Max(bindingSource1.Count - startRead, 0)
                                End If

                                ' Pads the connect-and-read phase to at least 4000 ms: after 1500
                                ' ms it sleeps 2500 ms more, after 5000 ms it does not sleep.
                                Dim dbLapsTime As TimeSpan = Now.Subtract(dbStartTime)
                                If dbLapsTime < TimeSpan.FromMilliseconds(4000) Then
                                    Threading.Thread.Sleep(TimeSpan.FromMilliseconds(4000) - dbLapsTime)
                                End If
                                If hasStopped = False Then
                                    RaiseEvent ProgressChanged(progress, String.Format(MSG_TABLES, Databases.Item(i).Tables.Item(j).Source, Databases.Item(i).Tables.Item(j).Target))
                                    ' A fixed pause after announcing the table pair, skipped once
                                    ' cancelled.
                                    Threading.Thread.Sleep(3000)
                                End If

                                ' With records_cnt at 0 the body never runs, so no record progress
                                ' is reported for that table.
                                For k As Integer = 0 To records_cnt - 1

                                    If hasStopped Then
                                        Exit For
                                    End If

                                    Try
                                        ' Position k + StartRead in the filtered source view;
                                        ' records_cnt keeps this within the view.
                                        Dim sourceDataRow As DataRowView = bindingSource1.Item(k + startRead)

                                        Dim recordMessage As String = String.Format(MSG_SYNC_TABLE, Databases.Item(i).Tables.Item(j).Source)
                                        Dim targetDataRow As DataRowView
                                        ' Pairs records by position. Example: StartWrite 5 and 8
                                        ' filtered target rows mean records 0 to 2 overwrite
                                        ' positions 5 to 7 and record 3 onwards adds new rows.
                                        If bindingSource2.Count > k + startWrite Then
                                            targetDataRow = bindingSource2.Item(k + startWrite)
                                        Else
                                            targetDataRow = bindingSource2.AddNew
                                        End If

                                        For z As Integer = 0 To Databases.Item(i).Tables.Item(j).Fields.Count - 1
                                            ' A field whose Source was not read, such as one with
                                            ' an empty Source, starts as DBNull, so its value can
                                            ' only come from NullValue.
                                            Dim newValue As Object = DBNull.Value
                                            If full_table.Columns.Contains(Databases.Item(i).Tables.Item(j).Fields(z).Source) Then
                                                newValue = sourceDataRow(Databases.Item(i).Tables.Item(j).Fields(z).Source)
                                            End If

                                            ' DBNull and empty strings both print as empty. With
                                            ' NullValue "NULL" they become DBNull; any other
                                            ' non-empty NullValue is used as literal text, so "0"
                                            ' on an INT field is written as 0 after conversion
                                            ' below.
                                            If newValue.ToString = String.Empty And Databases.Item(i).Tables.Item(j).Fields(z).NullValue <> String.Empty Then
                                                If Databases.Item(i).Tables.Item(j).Fields(z).NullValue <> "NULL" Then
                                                    newValue = Databases.Item(i).Tables.Item(j).Fields(z).NullValue
                                                Else
                                                    newValue = DBNull.Value
                                                End If
                                            End If

                                            Dim maxValue As Double = Databases.Item(i).Tables.Item(j).Fields(z).Maximum
                                            Dim minValue As Double = Databases.Item(i).Tables.Item(j).Fields(z).Minimum
                                            Dim tmpType As String = Databases.Item(i).Tables.Item(j).Fields(z).Type
                                            ' Converts by the field's type name. A failed
                                            ' conversion, including one from DBNull, falls back to
                                            ' False, 0, zero or the current time, so a DBNull
                                            ' produced by "NULL" ends as 0 for INT.
                                            If tmpType = VAR_TYPE_NAMES(VAR_TYPE.BIT) Then
                                                Try
                                                    newValue = CBool(newValue)
                                                Catch
                                                    newValue = False
                                                End Try
                                            ElseIf tmpType = VAR_TYPE_NAMES(VAR_TYPE.INT) Then
                                                Try
                                                    newValue = CInt(newValue)
                                                Catch
                                                    newValue = 0
                                                End Try

                                                ' maxValue above 0 caps the value and a non-zero
                                                ' minValue raises it. Example: Maximum 100 turns 250
                                                ' into 100 and Minimum 10 turns 3 into 10; the bound
                                                ' is stored as a Double.
                                                If maxValue > 0 And CInt(newValue) > maxValue Then
                                                    newValue = maxValue
                                                End If

                                                If minValue <> 0 And CInt(newValue) < minValue Then
                                                    newValue = minValue
                                                End If
                                            ElseIf tmpType = VAR_TYPE_NAMES(VAR_TYPE.DEC) Then
                                                Try
                                                    newValue = CDec(newValue)
                                                Catch
                                                    newValue = Decimal.Zero
                                                End Try

                                                If maxValue > 0 And CDec(newValue) > maxValue Then
                                                    newValue = maxValue
                                                End If

                                                If minValue <> 0 And CDec(newValue) < minValue Then
                                                    newValue = minValue
                                                End If
                                            ElseIf tmpType = VAR_TYPE_NAMES(VAR_TYPE.REAL) Then
                                                Try
                                                    newValue = CSng(newValue)
                                                Catch
                                                    newValue = 0.0F
                                                End Try

                                                If maxValue > 0 And CSng(newValue) > maxValue Then
                                                    newValue = maxValue
                                                End If

                                                If minValue <> 0 And CSng(newValue) < minValue Then
                                                    newValue = minValue
                                                End If
                                            ElseIf tmpType = VAR_TYPE_NAMES(VAR_TYPE.FLOAT) Then
                                                Try
                                                    newValue = CDbl(newValue)
                                                Catch
                                                    newValue = 0.0F
                                                End Try

                                                If maxValue > 0 And CDbl(newValue) > maxValue Then
                                                    newValue = maxValue
                                                End If

                                                If minValue <> 0 And CDbl(newValue) < minValue Then
                                                    newValue = minValue
                                                End If
                                            ElseIf tmpType = VAR_TYPE_NAMES(VAR_TYPE.DATETIME) Then
                                                Try
                                                    newValue = CDate(newValue)
                                                Catch
                                                    newValue = Now
                                                End Try
                                            ElseIf tmpType = VAR_TYPE_NAMES(VAR_TYPE.VCHAR) Then
                                                ' Maximum counts characters here: with Maximum 5,
                                                ' "abcdefg" becomes "abcde". DBNull becomes an empty
                                                ' string.
                                                If maxValue > 0 And newValue.ToString.Length > maxValue Then
                                                    newValue = newValue.ToString.Substring(0, maxValue)
                                                Else
                                                    newValue = newValue.ToString
                                                End If
                                            Else
                                                ' IMAGE and UNKNOWN take the column named by Source
                                                ' as read. They skip conversion and limits and
                                                ' replace any NullValue substitute made above.
                                                newValue = If(full_table.Columns.Contains(Databases.Item(i).Tables.Item(j).Fields(z).Source), sourceDataRow(Databases.Item(i).Tables.Item(j).Fields(z).Source), DBNull.Value)
                                            End If

                                            Try

                                                ' Without a relation the converted value is written;
                                                ' OVERWRITE replaces the target column and every
                                                ' other mode merges with what the target row already
                                                ' holds.
                                                If Databases.Item(i).Tables.Item(j).Fields.Item(z).Related Is Nothing Then
                                                    If Databases.Item(i).Tables.Item(j).Fields.Item(z).Mode = MODE_TYPE.OVERWRITE Then
                                                        targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target) = newValue
                                                    Else
                                                        ' BIT merges by Or, so once a target flag is True it
                                                        ' stays True; an unreadable target value counts as
                                                        ' False.
                                                        If tmpType = VAR_TYPE_NAMES(VAR_TYPE.BIT) Then
                                                            Dim tmp_value As Boolean = False
                                                            Try
                                                                tmp_value = CBool(targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target))
                                                            Catch
                                                            End Try
                                                            targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target) = (CBool(newValue) Or tmp_value)
                                                        ElseIf tmpType = VAR_TYPE_NAMES(VAR_TYPE.INT) Then
                                                            ' An unreadable target value, such as DBNull on a
                                                            ' new row, counts as 0, so the sum is just the
                                                            ' source value. Example: target 40, source 5 and
                                                            ' Maximum 42 give 42.
                                                            Dim tmp_value As Integer = Nothing
                                                            Try
                                                                tmp_value = CInt(targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target))
                                                            Catch
                                                            End Try
                                                            tmp_value += CInt(newValue)

                                                            If maxValue > 0 And tmp_value > maxValue Then
                                                                tmp_value = maxValue
                                                            End If
                                                            If minValue <> 0 And tmp_value < minValue Then
                                                                tmp_value = minValue
                                                            End If

                                                            targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target) = tmp_value
                                                        ElseIf tmpType = VAR_TYPE_NAMES(VAR_TYPE.DEC) Then
                                                            ' Same merge as INT with Decimal arithmetic, then
                                                            ' the same bounds.
                                                            Dim tmp_value As Decimal = Nothing
                                                            Try
                                                                tmp_value = CDec(targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target))
                                                            Catch
                                                            End Try
                                                            tmp_value = Decimal.Add(tmp_value, CDec(newValue))

                                                            If maxValue > 0 And tmp_value > maxValue Then
                                                                tmp_value = maxValue
                                                            End If
                                                            If minValue <> 0 And tmp_value < minValue Then
                                                                tmp_value = minValue
                                                            End If

                                                            targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target) = tmp_value
                                                        ElseIf tmpType = VAR_TYPE_NAMES(VAR_TYPE.REAL) Then
                                                            Dim tmp_value As Single = 0.0F
                                                            Try
                                                                tmp_value = CSng(targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target))
                                                            Catch
                                                            End Try
                                                            tmp_value += CSng(newValue)

                                                            If maxValue > 0 And tmp_value > maxValue Then
                                                                tmp_value = maxValue
                                                            End If
                                                            If minValue <> 0 And tmp_value < minValue Then
                                                                tmp_value = minValue
                                                            End If

                                                            targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target) = tmp_value
                                                        ElseIf tmpType = VAR_TYPE_NAMES(VAR_TYPE.FLOAT) Then
                                                            Dim tmp_value As Double = 0.0F
                                                            Try
                                                                tmp_value = CDbl(targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target))
                                                            Catch
                                                            End Try
                                                            tmp_value += CDbl(newValue)

                                                            If maxValue > 0 And tmp_value > maxValue Then
                                                                tmp_value = maxValue
                                                            End If
                                                            If minValue <> 0 And tmp_value < minValue Then
                                                                tmp_value = minValue
                                                            End If

                                                            targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target) = tmp_value
                                                        ElseIf tmpType = VAR_TYPE_NAMES(VAR_TYPE.VCHAR) Then
                                                            ' Text modes append after a space; STR_ROWS puts a
                                                            ' line break first. Example: target "abc" and source
                                                            ' "def" give "abc def", or "abc", a line break and "
                                                            ' def" with STR_ROWS; with Maximum 5 the first
                                                            ' becomes "abc d".
                                                            Dim tmp_value As String = targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target).ToString
                                                            If Databases.Item(i).Tables.Item(j).Fields.Item(z).Mode = MODE_TYPE.STR_ROWS Then
                                                                tmp_value &= vbCrLf
                                                            End If
                                                            If maxValue > 0 And (tmp_value & " " & newValue.ToString.Trim).Length > maxValue Then
                                                                targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target) = (tmp_value & " " & newValue.ToString).Substring(0, maxValue).Trim
                                                            Else
                                                                targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target) = (tmp_value & " " & newValue.ToString.Trim)
                                                            End If
                                                        Else
                                                            ' Types without a merge rule, such as DATETIME and
                                                            ' IMAGE, are overwritten in every mode.
                                                            targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target) = newValue
                                                        End If
                                                    End If
                                                ElseIf Databases.Item(i).Tables.Item(j).Fields.Item(z).Related.Table <> String.Empty And Databases.Item(i).Tables.Item(j).Fields.Item(z).Related.Search <> String.Empty And Databases.Item(i).Tables.Item(j).Fields.Item(z).Related.Key <> String.Empty Then
                                                    ' Reached only when the relation names Table, Search
                                                    ' and Key; otherwise nothing is written for this
                                                    ' field and the target column keeps its value.
                                                    Dim newKey As Object = DBNull.Value
                                                    ' An empty source value skips the lookup, so the key
                                                    ' stays DBNull and the relation's NullValue decides
                                                    ' what is written.
                                                    If newValue.ToString <> String.Empty Then
                                                        ' The related table is read whole from the target
                                                        ' database for every record and field, so rows
                                                        ' inserted for earlier records are found by later
                                                        ' ones.
                                                        Dim related_adapter As New SqlDataAdapter("SELECT * FROM " & Databases.Item(i).Tables.Item(j).Fields(z).Related.Table & ";", sql_connection)
                                                        Dim related_table As New DataTable
                                                        related_adapter.Fill(related_table)
                                                        Dim bindingSourceRelated As New BindingSource()
                                                        bindingSourceRelated.DataSource = related_table
                                                        bindingSourceRelated.Filter = Databases.Item(i).Tables.Item(j).Fields(z).Related.Filter
                                                        ' Find returns the position of a filtered row whose
                                                        ' Search column equals the value, or -1 when none
                                                        ' does.
                                                        Dim find_key As Integer = bindingSourceRelated.Find(Databases.Item(i).Tables.Item(j).Fields(z).Related.Search, newValue)
                                                        If find_key >= 0 Then
                                                            newKey = DirectCast(bindingSourceRelated.Item(find_key), DataRowView).Item(Databases.Item(i).Tables.Item(j).Fields(z).Related.Key)

                                                        ElseIf Databases.Item(i).Tables.Item(j).Fields.Item(z).Related.NewRelationDefaultValues.Count > 0 Then

                                                            ' With no match and no default values this branch is
                                                            ' skipped and the key stays DBNull. Otherwise the
                                                            ' new row gets the source value in Search plus each
                                                            ' default; a default whose text does not convert, or
                                                            ' whose Type has no branch, is left unset.
                                                            Dim newRelatedDataRow As DataRowView = bindingSourceRelated.AddNew
                                                            newRelatedDataRow.Item(Databases.Item(i).Tables.Item(j).Fields(z).Related.Search) = newValue

                                                            For q As Integer = 0 To Databases.Item(i).Tables.Item(j).Fields(z).Related.NewRelationDefaultValues.Count - 1
                                                                Try
                                                                    Dim tmp_target As String = Databases.Item(i).Tables.Item(j).Fields(z).Related.NewRelationDefaultValues.Item(q).Target
                                                                    Dim tmp_value As String = Databases.Item(i).Tables.Item(j).Fields(z).Related.NewRelationDefaultValues.Item(q).Value
                                                                    Dim defaultType As String = Databases.Item(i).Tables.Item(j).Fields(z).Related.NewRelationDefaultValues.Item(q).Type
                                                                    If defaultType = VAR_TYPE_NAMES(VAR_TYPE.BIT) Then
                                                                        newRelatedDataRow.Item(tmp_target) = CBool(tmp_value)
                                                                    ElseIf defaultType = VAR_TYPE_NAMES(VAR_TYPE.INT) Then
                                                                        newRelatedDataRow.Item(tmp_target) = CInt(tmp_value)
                                                                    ElseIf defaultType = VAR_TYPE_NAMES(VAR_TYPE.DEC) Then
                                                                        newRelatedDataRow.Item(tmp_target) = CDec(tmp_value)
                                                                    ElseIf defaultType = VAR_TYPE_NAMES(VAR_TYPE.REAL) Then
                                                                        newRelatedDataRow.Item(tmp_target) = CSng(tmp_value)
                                                                    ElseIf defaultType = VAR_TYPE_NAMES(VAR_TYPE.FLOAT) Then
                                                                        newRelatedDataRow.Item(tmp_target) = CDbl(tmp_value)
                                                                    ElseIf defaultType = VAR_TYPE_NAMES(VAR_TYPE.DATETIME) Then
                                                                        newRelatedDataRow.Item(tmp_target) = CDate(tmp_value)
                                                                    ElseIf defaultType = VAR_TYPE_NAMES(VAR_TYPE.VCHAR) Then
                                                                        newRelatedDataRow.Item(tmp_target) = tmp_value
                                                                    End If
                                                                Catch
                                                                End Try
                                                            Next

                                                            newRelatedDataRow.EndEdit()

                                                            ' Inserts the new row at once, then reloads the
                                                            ' table so the Key column holds what the database
                                                            ' stored, for example a generated value, and
                                                            ' searches again.
                                                            Dim relatedCommandBuilder As New SqlCommandBuilder(related_adapter)
                                                            relatedCommandBuilder.ConflictOption = ConflictOption.OverwriteChanges
                                                            related_adapter.Update(related_table)
                                                            related_table.Clear()
                                                            related_adapter.Fill(related_table)
                                                            bindingSourceRelated.DataSource = related_table
                                                            find_key = bindingSourceRelated.Find(Databases.Item(i).Tables.Item(j).Fields(z).Related.Search, newValue)
                                                            If find_key >= 0 Then
                                                                newKey = DirectCast(bindingSourceRelated.Item(find_key), DataRowView).Item(Databases.Item(i).Tables.Item(j).Fields(z).Related.Key)
                                                            End If
                                                        End If
                                                    End If
                                                    ' A found key is converted to the relation's Type
                                                    ' with the same fallbacks as field values; a Type
                                                    ' with no branch leaves the key as read.
                                                    If newKey.ToString <> String.Empty Then
                                                        Dim current_type As String = Databases.Item(i).Tables.Item(j).Fields(z).Related.Type
                                                        If current_type = VAR_TYPE_NAMES(VAR_TYPE.BIT) Then
                                                            Try
                                                                newKey = CBool(newKey)
                                                            Catch
                                                                newKey = False
                                                            End Try
                                                        ElseIf current_type = VAR_TYPE_NAMES(VAR_TYPE.INT) Then
                                                            Try
                                                                newKey = CInt(newKey)
                                                            Catch
                                                                newKey = 0
                                                            End Try
                                                        ElseIf current_type = VAR_TYPE_NAMES(VAR_TYPE.DEC) Then
                                                            Try
                                                                newKey = CDec(newKey)
                                                            Catch
                                                                newKey = Decimal.Zero
                                                            End Try
                                                        ElseIf current_type = VAR_TYPE_NAMES(VAR_TYPE.REAL) Then
                                                            Try
                                                                newKey = CSng(newKey)
                                                            Catch
                                                                newKey = 0.0F
                                                            End Try
                                                        ElseIf current_type = VAR_TYPE_NAMES(VAR_TYPE.FLOAT) Then
                                                            Try
                                                                newKey = CDbl(newKey)
                                                            Catch
                                                                newKey = 0.0F
                                                            End Try
                                                        ElseIf current_type = VAR_TYPE_NAMES(VAR_TYPE.DATETIME) Then
                                                            Try
                                                                newKey = CDate(newKey)
                                                            Catch
                                                                newKey = Now
                                                            End Try
                                                        ElseIf current_type = VAR_TYPE_NAMES(VAR_TYPE.VCHAR) Then
                                                            newKey = newKey.ToString
                                                        End If
                                                    ElseIf Databases.Item(i).Tables.Item(j).Fields.Item(z).Related.NullValue <> String.Empty Then
                                                        ' With no key, the relation's NullValue applies as
                                                        ' it does for fields: "NULL" writes DBNull, other
                                                        ' text is written as is, and an empty NullValue
                                                        ' writes the key unchanged.
                                                        If Databases.Item(i).Tables.Item(j).Fields.Item(z).Related.NullValue <> "NULL" Then
                                                            newKey = Databases.Item(i).Tables.Item(j).Fields.Item(z).Related.NullValue
                                                        Else
                                                            newKey = DBNull.Value
                                                        End If
                                                    End If

                                                    targetDataRow(Databases.Item(i).Tables.Item(j).Fields.Item(z).Target) = newKey
                                                End If
                                            Catch ex As Exception
                                                ' A failure on one field is counted and its message
                                                ' replaces the record's status text; the record's
                                                ' remaining fields are still processed.
                                                _cnt_errors += 1
                                                recordMessage = ex.Message
                                            End Try

                                        Next

                                        'salva riga
                                        targetDataRow.EndEdit()

                                        ' The percentage of records done, rounded to one decimal.
                                        ' Example: with 2000 records the first gives 0.05, which
                                        ' rounds to 0.0, the second 0.1; with 3 records the steps
                                        ' are 33.3, 66.7 and 100.0.
                                        Dim newProgress As Decimal = Math.Round(((100.0 / records_cnt) * (k + 1)), 1, MidpointRounding.ToEven)
                                        ' Raised only when the rounded value changes, so a field
                                        ' error message shows only if its record moves the
                                        ' percentage.
                                        If progress <> newProgress Then
                                            RaiseEvent ProgressChanged(newProgress, recordMessage & "  " & String.Format(MSG_RECORD_COPY, (k + 1)))
                                            Threading.Thread.Sleep(10)
                                        End If
                                        progress = newProgress

                                    Catch ex As Exception
                                        ' A failure outside the field loop skips the rest of this
                                        ' record, reports it, pauses five seconds and goes on with
                                        ' the next record.
                                        _cnt_errors += 1
                                        RaiseEvent ProgressError(progress, ex.Message)
                                        Threading.Thread.Sleep(5000)
                                    End Try
                                Next

                                'cancella eventuali elementi rimasti nella tabella di SQl nella partizioone
                                If bindingSource2.Count - startWrite > records_cnt Then
                                    ' Removes filtered target rows past the last one written.
                                    ' Example: 10 target rows, StartWrite 2 and 5 records written
                                    ' leave positions 7 to 9 to delete.
                                    RaiseEvent ProgressChanged(progress, MSG_RECORD_DELETE)
                                    dbStartTime = Now
                                    ' Working from the end keeps the lower positions valid while
                                    ' rows are removed; removed rows become deletions when the
                                    ' adapter updates.
                                    For k As Integer = bindingSource2.Count - 1 To records_cnt + startWrite Step -1
                                        If hasStopped Then
                                            Exit For
                                        End If
                                        bindingSource2.RemoveAt(k)
                                    Next
                                    dbLapsTime = Now.Subtract(dbStartTime)
                                    If dbLapsTime < TimeSpan.FromMilliseconds(4000) Then
                                        Threading.Thread.Sleep(TimeSpan.FromMilliseconds(4000) - dbLapsTime)
                                    End If
                                End If

                                ' Skipped after Cancel, so nothing changed in this table reaches
                                ' the target, except rows already inserted into related tables.
                                If hasStopped = False Then
                                    RaiseEvent ProgressChanged(progress, String.Format(MSG_SYNC_TABLE, Databases.Item(i).Tables.Item(j).Source) & "  " & MSG_SAVING_DATA)
                                    dbStartTime = Now
                                    Dim sql_commandBuilder As New SqlCommandBuilder(sql_table_adapter)
                                    sql_commandBuilder.ConflictOption = ConflictOption.OverwriteChanges
                                    ' One call sends every insert, edit and deletion made to
                                    ' sql_table, using the commands the builder generates.
                                    sql_table_adapter.Update(sql_table)

                                    dbLapsTime = Now.Subtract(dbStartTime)
                                    If dbLapsTime < TimeSpan.FromMilliseconds(4000) Then
                                        Threading.Thread.Sleep(TimeSpan.FromMilliseconds(4000) - dbLapsTime)
                                    End If
                                End If

                                sql_connection.Close()

                            End If

                        Catch ex As Exception
                            ' A failure reading, pairing or saving a table is counted and
                            ' reported, and the run continues with the next table after a
                            ' five-second pause.
                            _cnt_errors += 1
                            RaiseEvent ProgressError(progress, ex.Message)
                            Threading.Thread.Sleep(5000)
                        End Try
                    End If
                Next

            Next

        Catch ex As Exception
            ' Any failure outside the per-table handler ends the run and marks it stopped, so the
            ' closing message reads as cancelled.
            hasStopped = True
            RaiseEvent ProgressError(progress, ex.Message)
            Threading.Thread.Sleep(5000)
        Finally
            ' Cleared before ProgressCompleted is raised, so a handler of that event already sees
            ' Active as False.
            syncInProgress = False
        End Try

        ' Cancellation and a fatal failure give MSG_CANCELLED; otherwise the count picks the
        ' wording, for example 3 errors give "Sincronizzazione completata con 3 errori...".
        If hasStopped Then
            message = MSG_CANCELLED
        Else
            message = MSG_COMPLETED
            If _cnt_errors = 0 Then
                message &= " " & MSG_SUCCESS & "..."
            ElseIf _cnt_errors = 1 Then
                message &= " " & MSG_WITH_ERROR & "..."
            Else
                message &= " " & String.Format(MSG_WITH_ERRORS, _cnt_errors) & "..."
            End If
        End If

        ' Carries the percentage last reported, not necessarily 100.
        RaiseEvent ProgressCompleted(progress, message)

    End Sub

End Class
