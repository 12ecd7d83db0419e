Imports System.Net
Imports System.Runtime.InteropServices

''' <summary>
''' Tests of the calls the host makes on the manager, each starting from StartManager, which deletes
''' the token file and clears the cached series.
''' </summary>
Public Class ManagerTests

    <Fact>
    Public Sub GetAttributesAnswersTheServerFromThePreferencesAndRefusesOldHosts()
        ' StartManager has already set the server address to the loopback port, so the expected
        ' attributes report that server.
        Dim manager = StartManager("")
        Assert.Equal("name=DatastreamEDX, description=Datastream Online Database, dbid=DatastreamEDX, type=DSEDX,login=user|pass|, server=127.0.0.1:" & Port & ", nocreate, readonly, search=browser, searchattr=name,dotnet=40",
                     manager.GetAttributes("EViews9 2016-05-01"))
        ' A host below version 9, or version 9 with an earlier date, makes GetAttributes throw a
        ' COMException.
        Assert.Throws(Of COMException)(Function() manager.GetAttributes("EViews7 2016-05-01"))
        Assert.Throws(Of COMException)(Function() manager.GetAttributes("EViews9 2014-09-14"))
    End Sub

    <Fact>
    Public Sub GetAttributesSetsTheWebProxyFromTheProxyOptions()
        Dim manager = StartManager("")
        ' The default proxy is process-wide, so it is saved here and restored in Finally for the
        ' tests that follow.
        Dim systemProxy As IWebProxy = WebRequest.DefaultWebProxy
        Try
            manager.GetAttributes("EViews9 2016-05-01 (proxyserver=proxyhost:8080,proxyuser=CORP\jdoe,proxypwd=secret)")
            Dim proxy = CType(WebRequest.DefaultWebProxy, WebProxy)
            Dim credentials = CType(proxy.Credentials, NetworkCredential)
            ' The host:port option becomes an http URI with a trailing slash.
            Assert.Equal(New Uri("http://proxyhost:8080/"), proxy.Address)
            ' A backslash in the proxy user splits the domain from the user name.
            Assert.Equal({"CORP", "jdoe", "secret"}, {credentials.Domain, credentials.UserName, credentials.Password})
        Finally
            WebRequest.DefaultWebProxy = systemProxy
        End Try
    End Sub

    <Fact>
    Public Sub ConfigurePreferencesAnswersTheDialogsChoicesWithTheKeptFlags()
        Dim logFile As String = IO.Path.Combine(IO.Path.GetTempPath, "DatastreamEDX.log")
        IO.File.WriteAllText(logFile, "an earlier log" & vbCrLf)
        Dim manager = StartManager("usehttp10:on;ssl:on;debug:on;NAString:NA;redirect:gone|lost")
        ' The earlier log text is gone, so turning debug on starts a new log file rather than
        ' appending.
        Assert.EndsWith("[SETPREFERENCES] Debug File Created.", IO.File.ReadAllLines(logFile)(0))

        Dim prefs As String = ""
        ' The dialog is modal and blocks ConfigurePreferences until closed, so the handler must be
        ' armed first.
        WhenShown(Of DatastreamPreferences)(Sub(dialog)
                                                dialog.cmbCategory.SelectedItem = "Equities"
                                                dialog.chkSilent.Checked = True
                                                dialog.cmdSetPrefs.PerformClick()
                                            End Sub)
        Assert.True(manager.ConfigurePreferences("", "", "", prefs))
        ' Debug comes first, then the dialog's choices, then the kept flags and the server
        ' address, with unknown keys passed through unchanged.
        Assert.Equal("debug:on;seriescategory:Equities;silent:on;usehttp10:on;ssl:on;serveraddress:127.0.0.1:" & Port & ";NAString:NA;redirect:gone|lost", prefs)

        WhenShown(Of DatastreamPreferences)(Sub(dialog) dialog.cmdCancel.PerformClick())
        ' Cancel makes ConfigurePreferences return False.
        Assert.False(manager.ConfigurePreferences("", "", "", prefs))
    End Sub
End Class
