' The host's part for the tests: the DSWS stand-in on a free port, a manager started as the host
' starts it, and a way to drive the modal forms as a user would.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestHost

    Private server As DswsService.DswsServer
    Friend Port As Integer

    Friend ReadOnly TokenFile As String = IO.Path.Combine(IO.Path.GetTempPath, "DatastreamEDX.tok")

    ' A manager with these preferences, started against the stand-in, from a clean token file and
    ' no cached series.
    Friend Function StartManager(prefs As String) As DatastreamEDXDatabaseManager
        If server Is Nothing Then
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start()
            Port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
            probe.Stop()
            server = New DswsService.DswsServer(Port)
        End If
        IO.File.Delete(TokenFile)
        gretCodes = {}
        gretCategories = {}
        gretRejected = {}
        gFragment = ""
        gInfoArray = New String(-1, -1) {}
        Dim manager As New DatastreamEDXDatabaseManager
        manager.SetPreferences("silent:on;serveraddress:127.0.0.1:" & Port & ";" & prefs)
        manager.GetAttributes("EViews9 2016-05-01")
        Return manager
    End Function

    ' A port of this machine where every connection is dropped without an answer, as when the
    ' network fails after connecting.
    Friend Function DroppingPort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim worker As New Threading.Thread(Sub()
                                               While True
                                                   Using client = listener.AcceptTcpClient()
                                                       client.GetStream().Read(New Byte(4095) {}, 0, 4096)
                                                   End Using
                                               End While
                                           End Sub) With {.IsBackground = True}
        worker.Start()
        Return CType(listener.LocalEndpoint, Net.IPEndPoint).Port
    End Function

    Friend Function OpenDatabase(user As String, password As String) As IDatabase
        Return StartManager("").OpenDb("DatastreamEDX", OpenCreateMode.OpenExisting, ReadWriteMode.ReadOnlyAccess, "", user, password)
    End Function

    ' Runs action on the form of type T once it is shown, inside its modal loop.
    Friend Sub WhenShown(Of T As Form)(action As Action(Of T))
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim form As T = Application.OpenForms.OfType(Of T).FirstOrDefault()
                                   If form IsNot Nothing AndAlso form.Visible Then
                                       timer.Dispose()
                                       action(form)
                                   End If
                               End Sub
        timer.Start()
    End Sub

    ' An attribute table as "name=value" rows, joined with ", ".
    Friend Function Table(attr As Object) As String
        Dim rows As New List(Of String)
        For row As Integer = 0 To UBound(attr)
            rows.Add(attr(row, 0) & "=" & attr(row, 1))
        Next
        Return String.Join(", ", rows)
    End Function
End Module
