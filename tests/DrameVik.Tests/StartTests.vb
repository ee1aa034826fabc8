' The start: FormMain opens with the status that the settings file calls for; and the settings
' file: what Synchronization.Save writes, New Synchronization reads back.
Public Class StartTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it afterwards, so the settings file a
    ''' test saves is gone before the next test starts; File.Delete does not throw when the file is
    ''' already missing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(SettingsFile)
    End Sub

    ''' <summary>
    ''' Shows a real FormMain and reads two controls, returning e.g. "Pronto per la
    ''' sincronizzazione... / True". DoEvents lets the messages queued by Show be handled before the
    ''' controls are read. Find searches nested controls too, and indexing its result throws if a
    ''' control of that name is missing.
    ''' </summary>
    Private Function OpenFormMain() As String
        Using form As New FormMain
            form.Show()
            Windows.Forms.Application.DoEvents()
            Return form.Controls.Find("LblStatus", True)(0).Text & " / " & form.Controls.Find("BtnSynchronization", True)(0).Enabled
        End Using
    End Function

    <Fact>
    Public Sub FormMainWithoutSettingsHasNothingToSynchronize()
        ' Makes sure no settings file survives from elsewhere, so the form starts with nothing
        ' configured.
        IO.File.Delete(SettingsFile)
        Assert.Equal("Nessuna sincronizzazione disponibile... / False", OpenFormMain())
    End Sub

    <Fact>
    Public Sub FormMainWithOneDatabaseTableAndFieldIsReady()
        ' The smallest setup that counts as ready: one database holding one table with one field.
        SaveSettings(NewDatabase(Synchronization.DB_TYPE.MYSQL, MySqlSource, NewTable("job", "job_t", NewField("n", "n"))))
        Assert.Equal("Pronto per la sincronizzazione... / True", OpenFormMain())
    End Sub

    <Fact>
    Public Sub SaveWritesWhatNewSynchronizationReadsBack()
        ' Every property gets a distinct value, so a property that Save leaves out or the loader
        ' does not read back changes the described text and fails the comparison.
        Dim relation As New Synchronization.Database.Table.Field.Relation With {.Table = "cat", .Filter = "active = 1", .Search = "name", .Type = "INT", .Key = "id", .NullValue = ""}
        relation.NewRelationDefaultValues.Add(New Synchronization.Database.Table.Field.Relation.NewRelationDefaultValue With {.Target = "active", .Value = "True", .Type = "BIT"})
        relation.NewRelationDefaultValues.Add(New Synchronization.Database.Table.Field.Relation.NewRelationDefaultValue With {.Target = "note", .Value = "new", .Type = "NVARCHAR"})
        Dim related As Synchronization.Database.Table.Field = NewField("cat", "cat_id", "INT", 1, -5, 100.5, "n/a")
        related.Related = relation
        ' The three databases use different DB_TYPE values and differently shaped tables, so a
        ' type or a table that lands in the wrong place on load also shows up.
        Dim first As Synchronization.Database = NewDatabase(Synchronization.DB_TYPE.MYSQL, "first", NewTable("a", "b", NewField("x", "y")), NewTable("c", "d", NewField("p", "q", "DECIMAL", 2, 1, 9, ""), NewField("r", "s")))
        Dim second As Synchronization.Database = NewDatabase(Synchronization.DB_TYPE.ODBC, "second", NewTable("e", "f", NewField("t", "u", "DATETIME"), related))
        With second.Tables(0)
            .SourceFilter = "n > 1" : .TargetFilter = "g = 'w'" : .Mode = 1 : .StartRead = 2 : .StartWrite = 3 : .Maximum = 4
        End With
        Dim third As Synchronization.Database = NewDatabase(Synchronization.DB_TYPE.MSSQL, "third", NewTable("g", "h", NewField("v", "w")))
        third.Tables(0).Fields(0).Related = New Synchronization.Database.Table.Field.Relation With {.Table = "k", .Filter = "", .Search = "l", .Type = "NVARCHAR", .Key = "m", .NullValue = "NULL"}
        third.Tables(0).Fields(0).Related.NewRelationDefaultValues.Add(New Synchronization.Database.Table.Field.Relation.NewRelationDefaultValue With {.Target = "o", .Value = "1", .Type = "INT"})
        ' Taken before the empty table and the empty database are added, so it describes exactly
        ' what has to survive the load.
        Dim expected As String = Describe({first, second, third})

        ' A table without fields and a database without tables are dropped on load.
        second.Tables.Add(NewTable("empty", "empty"))
        ' The database without tables sits between two real ones, so dropping it must not shift or
        ' reorder the others.
        SaveSettings(first, NewDatabase(Synchronization.DB_TYPE.EXCEL, "no tables"), second, third)
        ' A new Synchronization loads the settings file just written, and its list is described in
        ' the same way as the expected one.
        Assert.Equal(expected, Describe(New Synchronization().Synchronizations))
    End Sub

    ''' <summary>
    ''' Flattens the databases into pipe-separated lines, one per database, table, field, relation
    ''' and default value, nested in order. Two lists therefore describe alike only if they match in
    ''' content and in order. A field without a relation adds just its own line.
    ''' </summary>
    Private Function Describe(databases As IEnumerable(Of Synchronization.Database)) As String
        Dim text As New Text.StringBuilder
        For Each database As Synchronization.Database In databases
            text.AppendLine(String.Join("|", database.Source, database.Target, database.Type))
            For Each table As Synchronization.Database.Table In database.Tables
                text.AppendLine(String.Join("|", table.Source, table.Target, table.SourceFilter, table.TargetFilter, table.Mode, table.StartRead, table.StartWrite, table.Maximum))
                For Each field As Synchronization.Database.Table.Field In table.Fields
                    text.AppendLine(String.Join("|", field.Source, field.Target, field.Mode, field.Type, field.Minimum, field.Maximum, field.NullValue))
                    If field.Related Is Nothing Then Continue For
                    With field.Related
                        text.AppendLine(String.Join("|", .Table, .Filter, .Search, .Type, .Key, .NullValue))
                    End With
                    For Each value As Synchronization.Database.Table.Field.Relation.NewRelationDefaultValue In field.Related.NewRelationDefaultValues
                        text.AppendLine(String.Join("|", value.Target, value.Value, value.Type))
                    Next
                Next
            Next
        Next
        Return text.ToString
    End Function

End Class
