' Connects the Datastream extension to the EViewsEdx host through COM as a database manager.
' GetAttributes checks the host's name, version and build from clientInfo and sets up the HTTP
' proxy. SetPreferences loads a stored option string into shared globals. ConfigurePreferences
' edits those globals through a dialog and writes them back as a string in the form SetPreferences
' parses: semicolon-separated name:value pairs. All state lives in shared globals such as gSSL,
' gDEBUG and gSERVERADDRESS, so SetProxyServer sees whatever gSSL held when GetAttributes ran.
' Copy, delete, rename, listing and name proposal return False or Nothing, and OpenDb creates the
' database object.
Imports System.Reflection
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Globalization
Imports EViewsEdx

Imports System.Windows.Forms
Imports System.Runtime.InteropServices

''' <summary>
''' Registered for COM under a fixed GUID with no generated class interface, so callers reach it
''' only through IDatabaseManager.
''' </summary>
<Guid("18280368-C2BC-4FA5-8F84-B2D9CB17FCF6")> <ComVisible(True)> <ClassInterface(ClassInterfaceType.None)> _
Public Class DatastreamEDXDatabaseManager
    Implements EViewsEdx.IDatabaseManager

    ''' <summary>
    ''' Default host; ConfigurePreferences leaves serveraddress out of the saved string when the
    ''' current address matches this ignoring case, and SetPreferences restores it when no override
    ''' is given.
    ''' </summary>
    Dim defaultServerUrl As String = "product.datastream.com"

    ''' <summary>
    ''' Leaves the search pattern unchanged.
    ''' </summary>
    Public Sub AdjustSearchNamePattern(ByRef objectIdPattern As String) Implements IDatabaseManager.AdjustSearchNamePattern

    End Sub

    Public Sub Close() Implements IDatabaseManager.Close
        ' Only forces a garbage collection.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Shows the preferences dialog and, on OK, rebuilds prefs from the globals; on cancel prefs is
    ''' not assigned and False is returned.
    ''' </summary>
    Public Function ConfigurePreferences(server As String, username As String, password As String, ByRef prefs As String) As Boolean Implements IDatabaseManager.ConfigurePreferences
        Dim config As New DatastreamPreferences
        Dim mfunc As String = "ConfigurePreferences"
        LogToFile(mfunc, "Entry")

        ' set pref defaults if changed by another db.
        gCategory = gDefaultSeriesCategory
        ' Category is reset to the default before the dialog opens, because the dialog's Load
        ' handler preselects gCategory in the combo box.
        gCategoryCode = gSeriesCategory.Item(gCategory)
        If config.ShowDialog() = DialogResult.OK Then

            ' The chosen category becomes both the new default and the current category; gSilent
            ' was already set by the dialog's OK handler.
            gDefaultSeriesCategory = config.cmbCategory.Text
            gCategory = gDefaultSeriesCategory
            gCategoryCode = gSeriesCategory.Item(gCategory)

            prefs = "seriescategory:" + Trim(gDefaultSeriesCategory)
            If gSilent = True Then
                prefs = prefs + ";silent:on"
            End If
            If gUseHttp10 = True Then
                prefs = prefs + ";usehttp10:on"
            End If
            If gSSL = True Then
                prefs = prefs + ";ssl:on"
            End If
            ' Debug preferences need to be the first ones in the list as they are processed immediatly.
            If gDEBUGNODATA Then
                prefs = "debugnodata:on;" + prefs
            End If
            If gDEBUG Then
                ' When debugnodata is on, debug:on is not added because SetPreferences turns debug
                ' on for debugnodata anyway: both on gives debugnodata:on;seriescategory:X, debug
                ' alone gives debug:on;seriescategory:X.
                prefs = IIf(gDEBUGNODATA = True, prefs, "debug:on;" + prefs)
            End If

            ' The address is stored only when it differs from the default, compared in lower case.
            If Not gSERVERADDRESS.ToLower = defaultServerUrl Then
                prefs = prefs + ";serveraddress:" + gSERVERADDRESS
            End If

            ' #N/A in any letter case is the default NA string and is not stored.
            If gDefaultNAString.ToLower <> "#n/a" Then
                prefs = prefs + ";NAString:" & gDefaultNAString
            End If

            ' Save the redirect strings
            If Not gRedirects Is Nothing Then
                ' Redirects are joined with | and SetPreferences splits them on the same
                ' character.
                prefs = prefs + ";redirect:" + Join(gRedirects, "|")
            End If

            ' Empty entries leave doubled separators; repeating the replace collapses runs such as
            ' ;;; down to one ;.
            While (InStr(prefs, ";;") > 0)
                LogToFile(mfunc, "Removing null preferences: " + prefs)
                prefs = prefs.Replace(";;", ";")
            End While

            LogToFile(mfunc, "Exit and Store Preferences: " + prefs)
            Return True
        End If
        ' Do nothing - dialog canceled.
        LogToFile(mfunc, "Exit return=false")
        Return False
    End Function


    Public Function CopyDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String, overwrite As Boolean) As Boolean Implements IDatabaseManager.CopyDb
        Return False
    End Function

    Public Function DeleteDb(databaseId As String, server As String, username As String, password As String) As Boolean Implements IDatabaseManager.DeleteDb
        Return False
    End Function

    ''' <summary>
    ''' Validates the host described by clientInfo, applies proxy settings, then returns the
    ''' attribute string describing this database type.
    ''' </summary>
    Public Function GetAttributes(clientInfo As String) Implements IDatabaseManager.GetAttributes
        Dim appName As String = Nothing
        Dim appVersion As Double
        Dim buildDate As Date
        Dim opts As Hashtable = Nothing
        Dim msg As String = ""
        Dim mfunc As String = "GetAttributes"
        LogToFile(mfunc, "Entry")

        ParseClientInfo(appName, appVersion, buildDate, opts, clientInfo)

        ' A host name other than EViews, or a version below 8 (including -1 when no version was
        ' parsed), alerts the user and aborts initialisation with a COMException.
        If appName <> "EViews" Or appVersion < 8 Then
            msg = "The DatastreamEDX Extension requires version 8.1 of EViews or higher."
            alertUser(msg)
            LogToFile(mfunc, msg)
            Throw New System.Runtime.InteropServices.COMException(vbCr & vbCr & "Unable to initialize the DatastreamEDX Extension", -2147219389)
        End If

        ' Builds older than a fixed cutoff are rejected the same way; a missing build date leaves
        ' buildDate at Date's default value, which is also rejected.
        If buildDate < "2014-09-15" Then
            msg = "The DatastreamEDX Extension requires a newer build of EViews. " + vbCr + "Please use Help/EViews Update from your EViews menus to update to the latest build."
            alertUser(msg)
            LogToFile(mfunc, msg)
            Throw New System.Runtime.InteropServices.COMException(vbCr & vbCr & "Unable to initialize the DatastreamEDX Extension", -2147219389)
        End If

        ' Proxy setup runs only after both checks pass, and it reads gSSL, so SSL takes effect
        ' here only if SetPreferences has already set it.
        SetProxyServer(opts)
        LogToFile(mfunc, "Exit")
        ' Comma-separated key=value attributes plus flags such as nocreate and readonly; the
        ' server entry carries the current gSERVERADDRESS.
        Return "name=DatastreamEDX, description=Datastream Online Database, dbid=DatastreamEDX, type=DSEDX,login=user|pass|, server=" + gSERVERADDRESS + ", nocreate, readonly, search=browser, searchattr=name,dotnet=40"
    End Function

    Public Function GetDatabaseIds(server As String, username As String, password As String) Implements IDatabaseManager.GetDatabaseIds
        Return Nothing
    End Function

    Public Function OpenDb(databaseId As String, oc_mode As OpenCreateMode, rw_mode As ReadWriteMode, server As String, username As String, password As String) As IDatabase Implements IDatabaseManager.OpenDb
        ' set pref defaults if changed by another db.
        gCategory = gDefaultSeriesCategory
        ' Category is reset to the default on each open in case another database changed
        ' gCategory; the new database gets this manager and the supplied credentials.
        gCategoryCode = gSeriesCategory.Item(gCategory)
        Return New DatastreamEDXDatabase(Me, databaseId, username, password)
    End Function
    Public Function ProposeName(ByRef objectId As String, destFormat As DbFormat, destFreqInfo As String) As Boolean Implements IDatabaseManager.ProposeName
        ' Not implemented for DSEDX database
        Return False
    End Function

    Public Function RenameDb(srcDatabaseId As String, destDatabaseId As String, server As String, username As String, password As String) As Boolean Implements IDatabaseManager.RenameDb
        Return False
    End Function

    ' Use to enable preference overrides
    Public Sub SetPreferences(prefs As String) Implements IDatabaseManager.SetPreferences
        ' Set Debug parameters as soon as possible
        ' The version is set from the file version on the resource file.

        Dim _assembly As Assembly = Assembly.GetExecutingAssembly()
        ' The version comes from the file version resource of the running assembly and is written
        ' to the debug log.
        Dim fileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(_assembly.Location)
        gDatastreamEDXVersion = fileVersionInfo.FileVersion

        Dim mFunc As String = "SetPreferences"

        ' The original string is kept for the debug log before cleansing.
        Dim value As String = prefs
        While (InStr(prefs, ";;") > 0)
            prefs = prefs.Replace(";;", ";")
        End While
        ' After doubled separators are collapsed, one leading and one trailing ; are removed so
        ' Split yields no empty first or last entry: ;debug:on;;ssl:on; becomes debug:on;ssl:on.
        If Left(prefs, 1) = ";" Then
            prefs = Mid(prefs, 2)
        End If
        If Right(prefs, 1) = ";" Then
            prefs = Left(prefs, Len(prefs) - 1)
        End If

        Dim options() As String
        Dim option_name As String
        Dim option_value As String
        Dim index As Integer
        Dim name As String

        options = prefs.Split(";")

        ' Flags revert to defaults before parsing, so an option absent from prefs switches off;
        ' gDefaultSeriesCategory and gRedirects are not reset and keep earlier values.
        gSilent = False
        gDEBUG = False
        gDEBUGNODATA = False
        gSERVERADDRESS = defaultServerUrl
        gDefaultNAString = "#N/A"
        gSSL = False
        gUseHttp10 = False

        For Each option_name In options
            option_name = Trim(option_name)
            ' Splits at the first colon only, so values may contain colons:
            ' serveraddress:host:8080 gives name serveraddress and value host:8080. A bare name
            ' gets an empty value.
            index = InStr(option_name, ":")
            If index > 0 Then
                name = Trim(Left(option_name, index - 1))
                option_value = Trim(Mid(option_name, index + 1))
            Else
                name = option_name
                option_value = ""
            End If

            If name.ToLower() = "seriescategory" Then
                gDefaultSeriesCategory = option_value
            End If

            If name.ToLower() = "debug" And option_value.ToLower() = "on" Then ' Write a new file, so the log is clean and obvious
                ' The log file in the temp folder is overwritten, not appended to, each time
                ' debug:on is parsed.
                File.WriteAllText(Path.Combine(Path.GetTempPath, gLOGFILE), Now.ToString + " [" + mFunc.ToUpper + "] Debug File Created." + vbCrLf)
                gDEBUG = True
                LogToFile(mFunc, "DatastreamEDX version: " + gDatastreamEDXVersion)
                LogToFile(mFunc, "Debug override detected")
            End If

            ' debugnodata implies debug; the log is recreated only if debug was not already on, so
            ' a debug:on earlier in the list keeps its log. This is why ConfigurePreferences puts
            ' these options first.
            If name.ToLower() = "debugnodata" And option_value.ToLower() = "on" Then
                gDEBUGNODATA = True
                If Not gDEBUG Then
                    File.WriteAllText(Path.Combine(Path.GetTempPath, gLOGFILE), Now.ToString + " [" + mFunc.ToUpper + "] Debug File Created." + vbCrLf)
                    gDEBUG = True
                    LogToFile(mFunc, "DatastreamEDX version: " + gDatastreamEDXVersion)
                End If
                LogToFile(mFunc, "Debug No Data override detected")
            End If

            If name.ToLower() = "silent" And option_value.ToLower() = "on" Then
                ' There is a dialog the user can chnage this from.
                gSilent = True
                LogToFile(mFunc, "Silent override detected")
            End If

            If name.ToLower() = "serveraddress" Then
                ' There is no dialog the user can change this from.
                gSERVERADDRESS = option_value
                LogToFile(mFunc, "Server TLD override detected: " + option_value)
            End If

            If name.ToLower() = "nastring" Then
                gDefaultNAString = option_value
                LogToFile(mFunc, "default NA string override detected: " + option_value)
            End If

            ' Save the redirect strings
            If name.ToLower() = "redirect" Then
                'Split the option_value on "|" and send it
                gRedirects = option_value.Split("|")
                ' Entries are logged joined by -- and then appended to gREDIRECTTEXT, which is not
                ' cleared here, so entries from earlier calls remain.
                LogToFile(mFunc, "Response redirect overrides detected: " + Join(gRedirects, "--"))
                'To save subsequent checks, we copy the redirect list into the gREDIRECTText list.
                gREDIRECTTEXT.AddRange(gRedirects.ToList())

            End If

            ' Only the value on enables these flags; any other value leaves the False set before
            ' the loop.
            If name.ToLower() = "usehttp10" And option_value.ToLower() = "on" Then
                gUseHttp10 = True
                LogToFile(mFunc, "Use Http 1.0 override detected")
            End If

            If name.ToLower() = "ssl" And option_value.ToLower() = "on" Then
                gSSL = True
                LogToFile(mFunc, "Use SSL override detected")
            End If

        Next

        ' Output some debug information 
        ' For .Net >= 4 function calls are dynamic, so moving the calls to LogToFiles inside IF statements.
        If gDEBUG = True Then

            ' Log preference information for debugging.
            LogToFile(mFunc, "Passed preferences: " + value)
            LogToFile(mFunc, "Cleansed preferences: " + prefs)
            ' Culture details are logged to help diagnose locale-dependent number and date
            ' formats.
            LogToFile(mFunc, "Current Regional Setting: " + RegionInfo.CurrentRegion.EnglishName + " {" + CultureInfo.CurrentCulture.Name + "}")
            LogToFile(mFunc, "Current Decimal Separator defined: " + NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator)
            LogToFile(mFunc, "Current Short Date pattern defined: " + CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern)
        End If
        LogToFile(mFunc, "Exit")
    End Sub

    ''' <summary>
    ''' Splits clientInfo on spaces into up to three tokens: the application name with a numeric
    ''' version suffix, a build date, and a parenthesised comma-separated key=value option list.
    ''' Missing tokens leave version -1, buildDate at its default and opts empty.
    ''' </summary>
    Public Shared Sub ParseClientInfo(ByRef appName As String, ByRef appVersion As Double, ByRef buildDate As Date, ByRef opts As Hashtable, ByVal clientInfo As String)
        Dim vals() As String = clientInfo.Split(" ")
        Dim mfunc As String = "ParseClientInfo"
        LogToFile(mfunc, "Entry")

        Dim temp As String
        Dim appFullName As String
        If vals.Count >= 1 Then
            appFullName = vals(0)
            LogToFile(mfunc, "App Full Name: " + appFullName)
            Dim i As Integer = Len(appFullName)
            appVersion = -1
            ' Scans suffixes from shortest to longest, and each numeric suffix overwrites the
            ' result, so the longest numeric tail wins: EViews10 gives 0, then 10 with name
            ' EViews, and stops changing at s10.
            While i > 0
                temp = appFullName.Substring(i - 1)
                If IsNumeric(temp) Then
                    appName = Left(appFullName, i - 1)
                    appVersion = temp
                End If
                i = i - 1
            End While
            LogToFile(mfunc, "App name and version: " + appName + " " & appVersion)
        Else
            appName = Nothing
            appVersion = -1
        End If

        If vals.Count >= 2 Then
            buildDate = vals(1)
            LogToFile(mfunc, "build date: " & buildDate)
        Else
            buildDate = Nothing
        End If

        opts = New Hashtable
        If vals.Count >= 3 Then
            Dim temp_str As String = vals(2)
            ' The options token must be longer than two characters and wrapped in parentheses;
            ' because clientInfo was split on spaces, it cannot contain spaces.
            If temp_str.Length > 2 And Left(temp_str, 1) = "(" And Right(temp_str, 1) = ")" Then
                temp_str = Mid(temp_str, 2, Len(temp_str) - 2)
                Dim pairs() As String = temp_str.Split(",")
                Dim pair, temp_key, temp_value As String
                Dim ind As Integer
                For Each pair In pairs
                    pair = Trim(pair)
                    ind = pair.IndexOf("=")
                    If ind >= 0 Then ' we allow the option to just be listed as a key.
                        temp_key = Trim(Left(pair, ind))
                        temp_value = Trim(Mid(pair, ind + 2))
                    Else
                        ' If there is no equal sign treat the pair element as a key with no value.
                        temp_key = pair
                        temp_value = Nothing
                    End If
                    ' Hashtable.Add throws on a repeated key, so each option may appear only once.
                    opts.Add(temp_key, temp_value)
                    ' The proxy password value is masked in the log.
                    LogToFile(mfunc, "other option key/value: " + temp_key + "/" + If(temp_key.ToLower() = "proxypwd", "********", temp_value))
                Next
            End If
        End If
        LogToFile(mfunc, "Exit")
    End Sub

    Function SetProxyServer(ByRef opts As Hashtable)
        Dim mfunc = "SetProxyServer"
        LogToFile(mfunc, "Entry")
        ' A key listed without = was stored with a Nothing value, so it counts as absent here, as
        ' does a missing key.
        If opts("proxyserver") IsNot Nothing Then
            Dim user_name As String
            Dim domain As String
            Dim password As String
            Dim creds As NetworkCredential
            Dim DefaultPort As Integer
            Dim proxyserver As String
            Dim Protocol As String
            user_name = opts("proxyuser")
            password = opts("proxypwd")
            ' Without an SSL proxy from the host, plain http on port 80 is used even if gSSL is
            ' on; with one, gSSL chooses between the SSL proxy on 443 and the plain proxy on 80.
            If opts("proxyserverssl") Is Nothing Then
                Protocol = "http"
                DefaultPort = 80
                proxyserver = opts("proxyserver")
                LogToFile(mfunc, "No EViews SSL Proxy defined, ignoring any DatastreamEDX SSL parameter.")
            Else
                Protocol = IIf(gSSL, "https", "http")
                DefaultPort = IIf(gSSL, 443, 80)
                proxyserver = IIf(gSSL, opts("proxyserverssl"), opts("proxyserver"))
                LogToFile(mfunc, "EViews SSL Proxy defined, DatastreamEDX SSL default applied.")
            End If

            gProtocol = Protocol + "://"

            LogToFile(mfunc, "Protocol: " + Protocol + " DefaultPort: " & DefaultPort & " Proxyserver: " + proxyserver)

            ' The default port is appended only when no colon is present: host becomes host:80, or
            ' host:443 under SSL.
            If Not proxyserver.Contains(":") Then proxyserver = proxyserver + ":" & DefaultPort

            creds = Nothing
            If user_name IsNot Nothing Then
                If Not user_name.Contains("\") Then
                    creds = New NetworkCredential(user_name, password)
                    LogToFile(mfunc, "User/Pwd credentials")
                Else
                    Dim idx As Integer = user_name.IndexOf("\"c)
                    domain = Left(user_name, idx)
                    user_name = Mid(user_name, idx + 2)
                    creds = New NetworkCredential(user_name, password, domain)
                    LogToFile(mfunc, "User/Pwd/Domain credentials")
                End If
            End If

            Dim proxyurl As String
            proxyurl = Protocol + "://" + proxyserver + "/"
            ' WebRequest.DefaultWebProxy is process-wide; without a proxy user, the current
            ' Windows security context's credentials are sent to the proxy.
            If creds IsNot Nothing Then
                WebRequest.DefaultWebProxy = New WebProxy(proxyurl, False, Nothing, creds)
                LogToFile(mfunc, "Set DefaultWebProxy with EViews supplied credentials")
            Else
                WebRequest.DefaultWebProxy = New WebProxy(proxyurl, False, Nothing, CredentialCache.DefaultCredentials)
                LogToFile(mfunc, "Set DefaultWebProxy with default credentials")
            End If
            LogToFile(mfunc, "Exit:True, proxy details configured.")
            Return True

        Else
            ' With no proxy, gSSL alone picks the protocol.
            gProtocol = IIf(gSSL = True, "https://", "http://")
            LogToFile(mfunc, "Exit:False, No proxy details to configure. Default HTTP Protocol defined: " + gProtocol)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the saved default category, not the current gCategory.
    ''' </summary>
    Function GetSeriesCategory()
        GetSeriesCategory = gDefaultSeriesCategory
    End Function
End Class
