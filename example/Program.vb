' Does the host's part: creates the extension's database manager, starts it with a client info,
' sets the preferences, opens the database with a user and password, then does one job.
' Usage: Example.exe CLIENTINFO PREFERENCES USER PASSWORD read|attributes|search|preferences [OBJECTID [FREQINFO]]
Module Program

    Sub Main(args() As String)
        Dim manager As IDatabaseManager = New DatastreamEDX.DatastreamEDXDatabaseManager
        ' GetAttributes takes the protocol and the server from the preferences, so these come first.
        manager.SetPreferences(args(1))
        Console.WriteLine(manager.GetAttributes(args(0)))
        Dim database As IDatabase = manager.OpenDb("DatastreamEDX", OpenCreateMode.OpenExisting, ReadWriteMode.ReadOnlyAccess, "", args(2), args(3))
        Dim attr As Object = Nothing, vals As Object = Nothing, ids As Object = Nothing
        Select Case args(4)
            Case "read"
                database.ReadObject(args(5), If(args.Length > 6, args(6), ""), attr, vals, ids)
                For i As Integer = 0 To UBound(vals)
                    Console.WriteLine(If(ids Is Nothing, "", ids(i)) & vbTab & vals(i))
                Next
                PrintTable(attr)
            Case "attributes"
                database.ReadObjectAttributes(args(5), "", attr)
                PrintTable(attr)
            Case "search"
                Dim attrNames As String = ""
                Dim objectId As String = ""
                database.SearchByBrowser(Nothing, attrNames)
                While database.SearchNext(objectId, attr)
                    Console.WriteLine(objectId)
                    PrintTable(attr)
                End While
            Case "preferences"
                Dim prefs As String = ""
                Console.WriteLine(If(manager.ConfigurePreferences("", args(2), args(3), prefs), prefs, "False"))
        End Select
        database.Close()
        manager.Close()
    End Sub

    Private Sub PrintTable(table As Object)
        For row As Integer = 0 To UBound(table)
            Console.WriteLine(vbTab & table(row, 0) & ": " & table(row, 1))
        Next
    End Sub
End Module
