Imports System.Net
Imports System.IO
Imports System.Xml
Imports System.Collections.Generic
Imports System.Text
Imports System.Security.Authentication
Imports System.Runtime.InteropServices

Module CommonCode

    ' Shared resources

#Region "Constant Declarations"

    ''' <summary>
    ''' Sent URL-encoded as __AppId with every token request.
    ''' </summary>
    Friend Const gEDXVersion As String = "DatastreamEDX_4.0.7"
    ''' <summary>
    ''' Token requests append their query to this path, and the GetData requests append
    ''' "GetData".
    ''' </summary>
    Friend Const gDSWSURL As String = "/dswsclient/V1/DSService.svc/rest/" 'REST version URL path
    ''' <summary>
    ''' The file lives in the user's temp folder and holds the token and expiry as
    ''' "token=...expiry=...".
    ''' </summary>
    Friend Const gTOKENFILE As String = "DatastreamEDX.tok"
    Friend Const gLOGFILE As String = "DatastreamEDX.log"
    Friend Const gMSGTITLE As String = "DatastreamEDX Interface" 'Message box and log title
    ''' <summary>
    ''' Because this list uses ";", the request builders split on ";" when it is used as
    ''' gStaticDatatypes.
    ''' </summary>
    Friend Const gBASICDATATYPES As String = "TYPE;NAME;BDATE;TIME;DS.CURR;GEOGN;ID;LCDATE;ESFREQ" 'Last entry Previously "ESDFF"
    ''' <summary>
    ''' These are matched, ignoring case, as substrings of an error value. gNODATA also labels
    ''' the first row of a no-data array.
    ''' </summary>
    Friend Const gNODATA As String = "NO DATA AVAILABLE"
    Friend Const gNODATATORETURN As String = "NO DATA TO RETURN"
    Friend Const gNOECONOMICDATA As String = "NO ECONOMIC DATA"
    ''' <summary>
    ''' A 503 or 504 gets one retry after this delay, and the wait keeps pumping UI messages.
    ''' </summary>
    Friend Const gWAIT504 As Integer = 5000 'milliseconds to wait before retrying request after 504
    Friend Const gWAIT503 As Integer = 1000 'milliseconds to wait before retrying request after 503

#End Region

#Region "Variable Declarations"

    Friend gCategory As String 'Currently requested taxonomies category
    Friend gDatastreamEDXVersion As String 'Version + 4 character random code
    ''' <summary>
    ''' The values are the codes sent as nav_category and compared with gretCategories, where
    ''' they are held as strings, such as "12" for Economics.
    ''' </summary>
    Friend ReadOnly gSeriesCategory As New Dictionary(Of String, Integer) From {{"Bond Indices and CDS", 9},
                                                                       {"Bonds and Convertibles", 13},
                                                                       {"Commodities", 6},
                                                                       {"Constituent Lists", 1},
                                                                       {"Credit Default Swaps", 32},
                                                                       {"Economics", 12},
                                                                       {"Equities", 0},
                                                                       {"Equity Indices", 3},
                                                                       {"Exchange Rates", 7},
                                                                       {"Futures", 15},
                                                                       {"Interest Rates", 8},
                                                                       {"Investment Trusts", 5},
                                                                       {"Options", 14},
                                                                       {"Unit Trusts", 4},
                                                                       {"User Created Indices", 42},
                                                                       {"User Created Timeseries", 57},
                                                                       {"User Portfolios and Lists", 43},
                                                                       {"Warrants", 11}}
    Friend gCategoryCode As Short 'Currently requested taxonomies category index
    Friend gUID As String = "" 'User login
    Friend gPASS As String = "" 'User password
    ''' <summary>
    ''' Held URL-encoded. It is "INITIALISED" while a login is under way, and any value
    ''' containing "cancelled" marks a cancelled login.
    ''' </summary>
    Friend gToken As String 'Most recent DSWS security token
    Friend gDefaultSeriesCategory As String = "Economics" 'Economics default category
    Friend gTokenExpiry As DateTime 'Previous token expiry
    ''' <summary>
    ''' Declared as Object so it can go straight into the Object result arrays.
    ''' </summary>
    Friend gDefaultNAString As Object = "#N/A" 'Default Not available string
    Friend gSilent As Boolean 'Suppresses message boxes when set
    Friend gRedirects() As String
    'SERVER VARIALES
    Friend gREDIRECTTEXT As New List(Of String) From {"this page can’t be displayed",
                                                      "this page cannot be displayed",
                                                      "can’t reach this page",
                                                      "cannot reach this page",
                                                      "unknown host",
                                                      "non riesco a visualizzare questa pagina",
                                                      "pagina irraggiungibile"} 'Non exhaustive list of Server response messages lifted from v3.x that identify server has redirected
    Friend gSERVERADDRESS As String = "product.datastream.com"
    ''' <summary>
    ''' Applied to every request built in this module.
    ''' </summary>
    Friend gUseHttp10 As Boolean = False 'set to True to revert to support for Proxy Servers that don't support HTTP 1.1
    Friend gSSL As Boolean = True
    'CODE RETRIEVAL VARIALES
    Friend gretCodes() As String = {} 'Returned series codes
    Friend gretCategories() As String = {} 'Returned series categories
    Friend gretRejected() As String = {} 'Rejected series indicator
    Friend gFragment As String 'Active URL fragment
    'STATIC DATA VARIABLES
    Friend gInfoArray(,) As String = New String(-1, -1) {} 'Array to store meta-data
    Friend gProtocol As String = "https://" 'Active location protocol
    Friend gStaticDatatypes As String = ""
    Friend gStaticSeries As String = ""
    'EXTENDED INFO ARRAY VARIABLES
    Friend gExtendedArray(,) As String = New String(-1, -1) {} 'Array to store extended meta-data
    ''' <summary>
    ''' The next free row of gExtendedArray, advanced by one for every value stored.
    ''' </summary>
    Friend gExtendedElement As Short = 0 'Series extended array index
    'TIMESERIES DATA VARIABLES
    Friend gTimeSeriesInfoArray(,) As Object = New Object(-1, -1) {} 'array to store starting points for data returns
    Friend gTimeSeriesExpressions As String = "" 'Datatypes requested in timeseries
    Friend gTimeSeriesProperties As String = "IsSymbolset,ReturnName" 'Datatypes properties (ReturnName on by default)
    Friend gTimeSeriesDescription As String = "" 'Description of returned series
    ''' <summary>
    ''' Index 0 is the frequency letter (D, W, M, Q or Y), 1 the start date and 2 the end date.
    ''' </summary>
    Friend gTimeSeriesDataRange() As String = {} 'DateRange and Frequency Settings: from mdates, frequency, Date range in SYYYY
    Friend gTimeSeriesReturnFrequency As String 'Server returned data frequency
    ''' <summary>
    ''' Set during interpretation when any ObjectArray or DateTimeArray value is returned.
    ''' </summary>
    Friend gReturnDataAsAlpha As Boolean = False 'Boolean flag controlling how data is returned to the spreadsheet
    'Version Rebuild Changes
    Friend gUpper As Short = -1 'Unspecifed controls the static information array upper bound
    Friend gIndex As Short = -1 'Unspecifed controls the discovery loops indexing array location
    Friend gErrorDetail As String 'When request for data returns a fault this variable should hold the full fault details
    Friend gExtendedOutput As Boolean = False
    Friend gDEBUG As Boolean
    Friend gDEBUGNODATA As Boolean
    Friend gDType As Boolean = False


#End Region

#Region "Shared Subroutines And Functions"

    ''' <summary>
    ''' Returns "OK" after storing gToken and gTokenExpiry, the service's message on a DSFault
    ''' reply, or "Fail" when the reply is not XML (gErrorDetail is then set). Status 404, 407
    ''' and 417 are raised as COMException instead of being returned.
    ''' </summary>
    Public Function get_rest_token(ByVal strID As String, ByVal strPWD As String) As String
        'Purpose :  Obtains security tokens from Thomson Reuters DSWS
        'Inputs :   strID - login username
        '           strPWD - login password
        'Returns:   Token Expiry and Value

        Dim strToken As String, _
            strQueryString As String = "Token?username=" & URLEncode(strID) & "&password=" & URLEncode(strPWD, True) & "&__AppId=" & URLEncode(gEDXVersion) & "&format=xml", _
            sURL As String = gProtocol & gSERVERADDRESS & gDSWSURL & strQueryString, _
            request As HttpWebRequest _
            , response As HttpWebResponse = Nothing, _
            reader As IO.StreamReader, _
            data As Stream, _
            sResponse As String, _
            token As String, _
            sExpiry As String, _
            dExpiry As DateTime, _
            docResponse As XmlDocument
        Dim sProcedure As String = "Get Token"

        ' The password is encoded with HideFromLog, so it is not written to the log.
        LogToFile(sProcedure, "Entry")
        strToken = "Fail"
        'assign URI 
        LogToFile(sProcedure, "Request Token")
        request = TryCast(WebRequest.Create(sURL), HttpWebRequest)
        ' Every request built in this module follows gUseHttp10 for its protocol version.
        request.ProtocolVersion = IIf(gUseHttp10, HttpVersion.Version10, HttpVersion.Version11)
        Try
            LogToFile(sProcedure, "Extract response...")
            response = TryCast(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException
            LogToFile(sProcedure, "Extract response exception: " & ex.Message)
            ' The status is recognised from the text of the exception message, not from the
            ' response status code. A failure without any response, such as a timeout or a
            ' refused connection, is reported as a connection failure.
            If ex.Message.ToLower.Contains("404") Or ex.Message.ToLower.Contains("could not be resolved") Or ex.Response Is Nothing Then
                LogToFile(sProcedure, "Login page can't be found so throwing Error.")
                Throw New COMException(vbCr & vbCr & "Unable to connect to Datastream. " & vbCr & "Please check your network connectivity to " & vbCr & vbCr & gProtocol & gSERVERADDRESS, -2147219381)
            ElseIf ex.Message.ToLower.Contains("407") Then
                LogToFile(sProcedure, "HTTP 407 Authentication required, so throwing Error.")
                Throw New COMException(vbCr & vbCr & "Unable to connect to Datastream. Local Internet Proxy Authentication is required. " & vbCr & "Please check your network connectivity to " & vbCr & vbCr & gProtocol & gSERVERADDRESS, -2147220688)
            ElseIf ex.Message.ToLower.Contains("417") Then
                LogToFile(sProcedure, "HTTP 417 error detected, try configuring HTTP 1.0 protocol instead.")
                Throw New COMException(vbCr & vbCr & "Unable to process request header. HTTP Error 417 was returned. " & vbCr & "Please try configuring HTTP 1.0 protocol instead.", -2147220592)
            ElseIf ex.Message.ToLower.Contains("503") Or ex.Message.ToLower.Contains("504") Then
                ' Exactly one retry follows the wait. A WebException on the retry is not
                ' classified again; its error response is read below like a normal reply.
                Try
                    If ex.Message.ToLower.Contains("504") Then
                        LogToFile(sProcedure, "HTTP 504 Gateway Timeout detected, so waiting " & gWAIT504 & " milliseconds to resubmit.")
                        wait(gWAIT504)
                    Else
                        LogToFile(sProcedure, "HTTP 503 Server Unavailable detected, so waiting " & gWAIT503 & " milliseconds to resubmit.")
                        wait(gWAIT503)
                    End If
                    LogToFile(sProcedure, "Retrying active request after waiting...")
                    response = TryCast(request.GetResponse(), HttpWebResponse)
                Catch wex As WebException
                    response = DirectCast(wex.Response, HttpWebResponse)
                End Try
            Else
                ' Other errors continue with the server's error response, so a DSFault body
                ' still reaches the fault check.
                response = DirectCast(ex.Response, HttpWebResponse)
            End If
        End Try
        LogToFile(sProcedure, "Process response")
        data = response.GetResponseStream()
        reader = New IO.StreamReader(data)
        sResponse = reader.ReadToEnd()
        reader.Close()
        response.Close()
        'We have a response so process
        docResponse = New XmlDocument
        Try
            docResponse.LoadXml(sResponse)
        Catch ex As Exception
            LogToFile(sProcedure, "Token response XML Load failure: " & ex.Message)
            alertUser("Token response XML Load failure: " & vbCr & ex.Message & vbCr & vbCr & "Please enable and check your log file for more detail.")
            LogToFile(sProcedure, "Token response XML failing XML:" & vbCr & sResponse)
            LogToFile(sProcedure, "Exit")
            gErrorDetail = "Failure loading returned token request XML"
            Return strToken
        End Try
        LogToFile(sProcedure, docResponse.OuterXml)
        'Check response for Login Errors
        If docResponse.ChildNodes.Item(0).Name = "DSFault" Then
            LogToFile(sProcedure, "Fault encountered: " & docResponse.SelectSingleNode("//*[local-name()='Message']").InnerText)
            strToken = docResponse.SelectSingleNode("//*[local-name()='Message']").InnerText
            LogToFile(sProcedure, "Exit")
        Else
            LogToFile(sProcedure, "Extract token details")
            token = docResponse.SelectSingleNode("//*[local-name()='TokenValue']").InnerText
            sExpiry = docResponse.SelectSingleNode("//*[local-name()='TokenExpiry']").InnerText
            ' Date.Parse reads the expiry with the current culture.
            dExpiry = Date.Parse(sExpiry)
            ' gToken is kept URL-encoded so it can go straight into query strings; the XML
            ' request bodies decode it again with URLDecode.
            gToken = URLEncode(token)
            gTokenExpiry = dExpiry
            strToken = "OK"
            LogToFile(sProcedure, "Exit")
            request = Nothing
            response = Nothing
            data = Nothing
            reader = Nothing
            docResponse = Nothing
        End If
        get_rest_token = strToken
    End Function

    Private Function URLEncode(ByVal StringVal As String, _
                              Optional ByVal HideFromLog As Boolean = False, _
                              Optional ByVal SpaceAsPlus As Boolean = False) As String
        'Purpose :  Convert data to HTML format so that it is passed correctly to the remote website
        'Inputs :   StringVal - Data needing formatting
        'Returns:   Formatted data

        Dim StringLen As Long = Len(StringVal), _
            Result As String, _
            CharCode As Int32, _
            [Char] As String, _
            Space As String, _
            I As Long, _
            Replacements() As String = {""}, _
            sProcedure As String = "Encode Data"

        LogToFile(sProcedure, "Entry")
        ' HideFromLog keeps the raw and encoded text out of the log; get_rest_token sets it
        ' for the password.
        If Not HideFromLog Then
            LogToFile(sProcedure, "Encoding: " & StringVal)
        End If
        Result = StringVal
        If StringLen > 0 Then
            ' Replacements gets StringLen + 1 slots and index 0 is never set, so Join adds
            ' nothing for it. An empty input keeps {""} and encodes to "".
            ReDim Replacements(StringLen)
        End If
        If SpaceAsPlus Then
            Space = "+"
        Else
            Space = "%20"
        End If
        ' Keeps letters, digits and "-._~", writes spaces as "%20" or "+", and writes every
        ' other character as "%" plus its hex code. Example: "a b&c" gives "a%20b%26c", or
        ' "a+b%26c" with SpaceAsPlus. Asc gives the ANSI code-page value, so non-ASCII
        ' characters are encoded as code-page bytes: "é" gives "%E9" under Windows-1252.
        For I = 1 To StringLen
            [Char] = Mid$(StringVal, I, 1)
            CharCode = Asc([Char])
            Select Case CharCode
                Case Asc("a") To Asc("z"), _
                     Asc("A") To Asc("Z"), _
                     Asc("0") To Asc("9"), _
                     Asc("-"), Asc("."), Asc("_"), Asc("~")
                    Replacements(I) = [Char]
                Case Asc(" ")
                    Replacements(I) = Space
                ' Codes below 16 are padded to two hex digits: Chr(9) gives "%09".
                Case 0 To &HF
                    Replacements(I) = "%0" & Hex(CharCode)
                Case Else
                    Replacements(I) = "%" & Hex(CharCode)
            End Select
        Next I
        Result = Join(Replacements, "")
        If Not HideFromLog Then
            LogToFile(sProcedure, "Encoded: " & Result)
        End If
        LogToFile(sProcedure, "Exit")
        URLEncode = Result
    End Function

    ''' <summary>
    ''' Turns "+" into a space and "%hh" into the character for byte hh, building the result one
    ''' character at a time.
    ''' </summary>
    Private Function URLDecode(ByVal StringToDecode As String) As String
        'Purpose :  Convert received data from HTML format for Excel
        'Inputs :   StringToDecode - data to convert
        'Returns:   Converted data

        Dim TempAns As String = "", _
            CurChr As Int32, _
            sProcedure As String = "Decode Data"

        LogToFile(sProcedure, "Entry")
        LogToFile(sProcedure, "Decoding: " & StringToDecode)
        CurChr = 1
        ' Every "%C2" is dropped before decoding. A two-byte UTF-8 sequence such as "%C2%A3"
        ' becomes the single byte A3, which Chr maps through the ANSI code page ("£" under
        ' Windows-1252).
        If InStr(StringToDecode, "%C2") > 0 Then
            StringToDecode = StringToDecode.Replace("%C2", "")
        End If
        ' The loop ends only when CurChr sits exactly one past the last character. Every "%"
        ' must therefore be followed by two characters.
        While CurChr - 1 <> Len(StringToDecode)
            Select Case Mid(StringToDecode, CurChr, 1)
                Case "+"
                    TempAns = TempAns & " "
                Case "%"
                    ' Val of a pair that is not hex gives 0, which becomes Chr(0).
                    TempAns = TempAns & Chr(CInt(Val("&h" & Mid(StringToDecode, CurChr + 1, 2))))
                    CurChr = CurChr + 2
                Case Else
                    TempAns = TempAns & Mid(StringToDecode, CurChr, 1)
            End Select
            CurChr = CurChr + 1
        End While
        URLDecode = TempAns
        LogToFile(sProcedure, "Decoded: " & URLDecode)
        LogToFile(sProcedure, "Exit")
    End Function

    ''' <summary>
    ''' Fills the parallel arrays gretCodes, gretCategories and gretRejected from gFragment.
    ''' Element i of each refers to the same selection.
    ''' </summary>
    Friend Sub ExtractCodes()
        'Purpose :  Extracts selected codes and categories
        'Inputs :   gFragment - Fragment containing SERIESCODES
        'Globals : gretCodes
        '          gretCategories
        '          gretRejected
        'Returns:   Nothing

        Dim sProcedure As String = "Extract codes", _
            sSeriesList As String, _
            sCategorylist As String, _
            sRejectedlist As String

        LogToFile(sProcedure, "Entry")
        ' An empty fragment leaves gretCodes, gretCategories and gretRejected holding the
        ' previous selection.
        If gFragment = "" Then
            'No fragment so there is nothing to extract
        Else
            'Extract returned series codes
            sSeriesList = Mid(GetQueryParam("mnemonicList", gFragment), 15)
            gretCodes = sSeriesList.Split(",")
            'Extract returned series taxonomy category
            sCategorylist = Mid(GetQueryParam("categoryList", gFragment), 15)
            gretCategories = sCategorylist.Split(",")
            'Extract rejected stocks
            sRejectedlist = Mid(GetQueryParam("disallowedItems", gFragment), 18)
            gretRejected = sRejectedlist.Split(",")
            ' Only the last category in the list is remembered. It must be a number that
            ' appears among the gSeriesCategory values, otherwise First throws. An empty last
            ' entry leaves gCategory and gCategoryCode as they were.
            If gretCategories(UBound(gretCategories)).Length > 0 Then
                gCategory = (From kvp In gSeriesCategory Select kvp Where kvp.Value = gretCategories(UBound(gretCategories))).First.Key
                gCategoryCode = gSeriesCategory(gCategory)
            End If
            LogToFile(sProcedure, "Returned codes: " & String.Join("|", gretCodes))
            LogToFile(sProcedure, "Rejected codes: " & String.Join("|", gretRejected))
            LogToFile(sProcedure, "Remembered category: " & gCategory)
            ' Only the last disallowed entry is tested; any text there raises the alert.
            If gretRejected(UBound(gretRejected)).Length > 0 Then
                alertUser("Some items in your selection were not valid and have been removed")
            End If
        End If
        LogToFile(sProcedure, "Exit")
    End Sub

    ''' <summary>
    ''' paramName goes into the pattern unescaped, so it must not contain regex metacharacters.
    ''' Only the first match counts. The returned text still starts with "&amp;" or "?" and
    ''' "name=", decoded together with the value, and callers strip that prefix. Example:
    ''' "?a=1&amp;mnemonicList=X%2CY" with "mnemonicList" gives "&amp;mnemonicList=X,Y".
    ''' </summary>
    Private Function GetQueryParam(ByVal paramName, ByVal URL) As String
        'This function uses regular expressions to extract the required value from Url string provided
        'Purpose :  Extract specific value from URL Fragment
        'Inputs :   Fragment = URL fragment, ParamName = Property required
        'Returns:   Parameter value from fragment or "" if parameter not present

        Dim qsRegex As System.Text.RegularExpressions.Regex
        Dim qsMatches As Object

        qsRegex = New System.Text.RegularExpressions.Regex("[&?]" & paramName & "=([^&]*)")
        qsMatches = qsRegex.Matches(URL)

        ' Return the query string value, or "" if the query string
        ' doesn't contain the parameter we're looking for.
        If qsMatches.Count >= 1 Then
            GetQueryParam = URLDecode(qsMatches(0).ToString)
        Else
            GetQueryParam = ""
        End If

    End Function

    ''' <summary>
    ''' Appends one line to gLOGFILE in the temp folder, only while gDEBUG is set. The file is
    ''' opened and closed for each line. Every exception is swallowed, so logging never
    ''' interrupts the caller.
    ''' </summary>
    Friend Sub LogToFile(ByVal sProcedure As String, _
                         ByVal sMessage As String)
        'Purpose :  Log notable events to file
        'Inputs :   sMessage = Message to be written, sProcedure = log header

        Dim sWrite As String

        Try
            sWrite = Date.Now.ToString & " [" & sProcedure.ToUpper & "] " & sMessage
            If gDEBUG Then
                Using w As IO.StreamWriter = New IO.StreamWriter(IO.Path.Combine(IO.Path.GetTempPath, gLOGFILE), True)
                    w.WriteLine(sWrite)
                End Using
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' While gSilent is set the message is not shown anywhere; only what the caller logged
    ''' remains.
    ''' </summary>
    Friend Sub alertUser(ByVal sMessage As String)
        'Purpose :  Shows a message to the user unless running silently
        'Inputs :   sMessage - message to display
        'Returns :  Nothing
        If Not gSilent Then
            MsgBox(sMessage, MsgBoxStyle.OkOnly, gMSGTITLE)
        End If
    End Sub

    ''' <summary>
    ''' Returns "FAIL" when gToken ends up containing "cancelled", otherwise the URL-encoded
    ''' gToken. It reads the cached token from gTOKENFILE in the temp folder. It refreshes when
    ''' fewer than four hours remain, which may open the login form.
    ''' </summary>
    Friend Function ObtainLoginToken() As String
        'Purpose :  Takes username and password from user, determines token expiry and initiated process to obtain new tokens. Returns "FAIL if couldn't login or if login is cancelled
        'Inputs :   None
        'Returns :  None
        'Change: Now returns token as string to accomodate Rest implementation
        Dim sToken As String, _
            dExpiry As DateTime = Date.Now, _
            dReadTime As DateTime, _
            dReadDone As DateTime, _
            sProcedure As String = "ObtainLoginToken", _
            ex As Exception

        ' gToken is reset before the cache is read. Cancellation is detected later by the
        ' substring "cancelled" anywhere in it, compared in lower case.
        gToken = "INITIALISED"
        'Change to Store session token for reuse
        sToken = ""
        LogToFile(sProcedure, "Entry")
        Try
            'check session variable for cached token
            LogToFile(sProcedure, "Read token file")
            dReadTime = Date.Now
            sToken = IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetTempPath, gTOKENFILE))
            dReadDone = Date.Now
            LogToFile(sProcedure, "Read token file in " & (dReadDone - dReadTime).ToString & " seconds")
        Catch ex
            LogToFile(sProcedure, "token file exception: " & ex.Message)
        End Try
        ' A missing or unreadable file leaves sToken empty and dExpiry at the moment of entry.
        ' That is already under four hours away, so a refresh always follows.
        If sToken <> "" Then
            ' The cache file reads "token=<token>expiry=<expiry>". Left cuts just before
            ' "expiry", and Mid from 7 skips "token=" (6 characters). Example:
            ' "token=abcexpiry=X" gives "abc".
            gToken = Mid(Left(sToken, InStr(sToken, "expiry") - 1), 7)
            Try
                ' Adding 7 skips "expiry=" (7 characters). CDate reads the text with the
                ' current culture, the same culture RefreshToken used when it wrote the value.
                gTokenExpiry = CDate(Mid(sToken, InStr(sToken, "expiry") + 7))
                dExpiry = gTokenExpiry
                LogToFile(sProcedure, "Token extracted. Time remaining=" & (dExpiry - Date.Now).ToString)
            Catch e As Exception
                LogToFile(sProcedure, "token file exception: " & e.Message)
                RefreshToken()
                ' Refreshed already, so the expiry check below does not refresh a second time.
                dExpiry = Date.MaxValue
            End Try
        End If
        'Check if token has expired
        If (dExpiry - Date.Now).TotalHours < 4 Then
            LogToFile(sProcedure, "Token refresh required")
            RefreshToken()
        End If
        LogToFile(sProcedure, "Exit")
        'If gToken is still cancelled declare the FAIL status
        If InStr(gToken.ToLower, "cancelled") > 0 Then
            ObtainLoginToken = "FAIL"
        Else
            ObtainLoginToken = gToken
        End If
    End Function

    ''' <summary>
    ''' Uses gUID and gPASS when both are set, otherwise opens the login form. A rejected
    ''' refresh shows the service's message (or "Fail") and then opens the form.
    ''' </summary>
    Private Sub RefreshToken()
        'Purpose :  Takes username and password from user, generates (new) token expiry and stores to workbook
        'Inputs :   None
        'Returns :  None

        Dim sProcedure As String = "RefreshToken", _
            sResponse As String

        If gUID = "" Or gPASS = "" Then
            'No credentials stored so launch login screen
            LogToFile(sProcedure, "Token refresh required - credentials missing")
            DSWSLogin()
        Else
            LogToFile(sProcedure, "Token refresh required - credentials supplied")
            sResponse = get_rest_token(gUID, gPASS)
            If sResponse <> "OK" Then
                'Incorrect credentials on file, shout at the user.
                LogToFile(sProcedure, "Token refresh rejected. Response: " & sResponse)
                alertUser(sResponse)
                DSWSLogin()
            Else
                'Newtoken is OK - exit sub
                LogToFile(sProcedure, "Storing Token")
                ' Written in the layout ObtainLoginToken parses. gTokenExpiry is turned into
                ' text with the current culture, so the file reads back correctly only under
                ' the same culture.
                IO.File.WriteAllText(IO.Path.Combine(IO.Path.GetTempPath, gTOKENFILE), "token=" & gToken & "expiry=" & gTokenExpiry)
                LogToFile(sProcedure, "New token requested. Expires: expiry=" & gTokenExpiry)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prefills the form with any stored credentials. After the modal dialog closes, gToken is
    ''' written to the cache file unless it contains "cancelled".
    ''' </summary>
    Private Sub DSWSLogin()
        'Purpose :  Launches form if no username/password present to obtain user credentials
        'Inputs :   User credentials and login request
        'Returns :  None


        Dim fLogin As New DSWSLogin, _
            sProcedure As String = "Login"

        LogToFile(sProcedure, "Entry")
        If gUID <> "" Then
            fLogin.txtDSID.Text = gUID
        End If
        If gPASS <> "" Then
            fLogin.txtDSPWD.Text = gPASS
        End If
        LogToFile(sProcedure, "Invoking login...")
        fLogin.ShowDialog()
        If InStr(gToken.ToLower, "cancelled") = 0 Then
            LogToFile(sProcedure, "Storing Token")
            IO.File.WriteAllText(IO.Path.Combine(IO.Path.GetTempPath, gTOKENFILE), "token=" & gToken & "expiry=" & gTokenExpiry)
            LogToFile(sProcedure, "New token requested. Expires: expiry=" & gTokenExpiry)
        End If
        fLogin = Nothing
        LogToFile(sProcedure, "Exit")
    End Sub

    ''' <summary>
    ''' gToken goes into the URL as it is, since it is already URL-encoded; "%22_blank%22" is
    ''' "_blank" in quotes. gDType selects the datatype browser and then no category is sent.
    ''' </summary>
    Friend Sub showBlockingSeriesPicker()
        'Purpose :  Displays iframed version of the Datastream Web Series picker page and blocks
        'Inputs :   gToken, gCategory
        'Returns :  Codes of selected series
        Dim fNavigator As New DatastreamSeriesPicker, _
            surl As String = gProtocol & _
                             gSERVERADDRESS & _
                             "/dswsclient/SeriesLookupHost.aspx?token=" & _
                             gToken & _
                             "&returnUrl=%22_blank%22", _
            sProcedure As String = "Show Series Picker"
        LogToFile(sProcedure, "Entry")

        If gDType Then
            LogToFile(sProcedure, "Datatype browser required")
            sURL = sURL & "&dt=true"
        Else
            LogToFile(sProcedure, "Navigator Series Picker. Category=" & gCategoryCode)
            sURL = sURL & "&nav_category=" & gCategoryCode
        End If
        LogToFile(sProcedure, sURL)
        LogToFile(sProcedure, "initialise navigation")
        ' Navigation starts before ShowDialog, which blocks until the form closes.
        fNavigator.WebBrowser1.Navigate(sURL)
        LogToFile(sProcedure, "Show Series Picker")
        fNavigator.ShowDialog()
        fNavigator = Nothing
        LogToFile(sProcedure, "Exit")
    End Sub

    ''' <summary>
    ''' Obtains a token first, which may show the login form. It then sizes the target array and
    ''' sends the snapshot request. With no token nothing is requested and the arrays are
    ''' untouched.
    ''' </summary>
    Friend Sub GetDSWSStaticData()
        'PurposeS   Obtain data from Datastream and populate resultant array
        'Inputs :   gUID = Datastream user name
        '           gPASS = Datastream user password
        '           gToken = valid login token
        '           gProtocol = http:// or https://
        '           gSERVERADDRESS = Datastream server address
        '           gStaticDatatypes = comma or semicolon seperated string of requested datatypes
        'Globals:   gInfoArray(,)
        'Returns:   None

        Dim sProcedure As String = "Get Basic Data", _
            DataSeparator As String = ","

        LogToFile(sProcedure, "Entry")
        'If an error has been encountered with the data request do not process.
        If ObtainLoginToken() = "FAIL" Then
            alertUser("Your Datastream Access Token is Invalid." & vbCr & "Please try logging in again.")
            LogToFile(sProcedure, "Invalid Token Detected")
        Else
            ' A single ";" anywhere switches the separator, so a list must use one separator
            ' throughout: "A;B,C" splits into "A" and "B,C".
            LogToFile(sProcedure, "Invoking DSWS data call...")
            'Check the separator used in the users properties string 
            DataSeparator = IIf(InStr(gStaticDatatypes, ";") > 0, ";", ",")
            ' Extended output gets one label/value row per requested datatype:
            ' "EADJ;ESRCE;ESUNT" has UBound 2, giving 3 rows. The basic array instead gets one
            ' row per selected code and eight columns.
            If gExtendedOutput Then
                'Set the size of the extended info array to the max number of returned datatypes across all codes
                ReDim gExtendedArray(UBound(Split(gStaticDatatypes, DataSeparator)), 1)
            Else
                'Set the size of the staic info array to the max number of returned datatypes across all codes
                ReDim gInfoArray(UBound(gretCodes), 7)
                ' Column 0 is filled here so rows keep selection order and
                ' PopulateBasicInfoArray can find each row by its code.
                For i As Integer = 0 To UBound(gretCodes)
                    'Populate codes array so we always display them in order of selection
                    gInfoArray(i, 0) = gretCodes(i)
                Next i
            End If
            GetStaticData_Rest_Post()
        End If
        LogToFile(sProcedure, "Exit")
    End Sub

    Private Sub GetStaticData_Rest_Post()
        'Purpose :  Requests meta-data from DSWS and processes the response
        'Inputs :   None
        'Globals:   None
        'Returns:   None

        Dim sProcedure As String = "GetStaticData_POST", _
            StaticDataRequestBody As Byte(), _
            request As HttpWebRequest, _
            data As Stream, _
            utf8 As UTF8Encoding, _
            response As HttpWebResponse = Nothing, _
            reader As IO.StreamReader, _
            sResponse As String, _
            sURL As String

        'Build the request url
        LogToFile(sProcedure, "Entry")
        sURL = gProtocol & gSERVERADDRESS & gDSWSURL & "GetData"
        Dim xmlDataRequest As New XmlDocument, _
            xmlResponse As XmlDocument, _
            RequestRoot As XmlNode

        ' The template has one placeholder DSDataType, which CreateStaticDataRequest replaces.
        ' The token is written into the body decoded, since gToken is kept URL-encoded.
        xmlDataRequest.LoadXml("<DSGetDataRequest xmlns='http://dsws.datastream.com/client/V1/' xmlns:i='http://www.w3.org/2001/XMLSchema-instance'><DataRequest><DataTypes><DSDataType><Properties i:nil='true'/><Value/></DSDataType></DataTypes><Date><End/><Frequency/><Kind/><Start/></Date><Instrument><Properties i:nil='true'/><Value/></Instrument><Tag i:nil='true'/></DataRequest><TokenValue/></DSGetDataRequest>")
        'Apply the token to the xmldoucment before populating the data request fields
        xmlDataRequest.SelectSingleNode("//*[local-name()='TokenValue']").InnerText = URLDecode(gToken)
        RequestRoot = xmlDataRequest.SelectSingleNode("//*[local-name()='DataRequest']")
        CreateStaticDataRequest(RequestRoot)
        request = TryCast(WebRequest.Create(sURL), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/xml"
        request.Accept = "application/xml"
        request.ProtocolVersion = IIf(gUseHttp10, HttpVersion.Version10, HttpVersion.Version11)
        utf8 = New UTF8Encoding()
        StaticDataRequestBody = utf8.GetBytes(xmlDataRequest.OuterXml)
        ' The body must be written and its stream closed before GetResponse sends the request.
        data = request.GetRequestStream
        data.Write(StaticDataRequestBody, 0, StaticDataRequestBody.Length)
        data.Close()
        LogToFile(sProcedure, "Submit Data Request..")
        ' Handled as in get_rest_token: 404, 407, 417 and no response at all are raised as
        ' COMException, 503 and 504 get one retry, and anything else continues with the error
        ' response body.
        Try
            LogToFile(sProcedure, "Extract response...")
            response = TryCast(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException
            LogToFile(sProcedure, "Extract response exception: " & ex.Message)
            If ex.Message.ToLower.Contains("404") Or ex.Message.ToLower.Contains("could not be resolved") Or ex.Response Is Nothing Then
                LogToFile(sProcedure, "Data page can't be found so throwing Error.")
                Throw New COMException(vbCr & vbCr & "Unable to connect to Datastream. " & vbCr & "Please check your network connectivity to " & vbCr & vbCr & gProtocol & gSERVERADDRESS, -2147219381)
            ElseIf ex.Message.ToLower.Contains("407") Then
                LogToFile(sProcedure, "HTTP 407 Authentication required, so throwing Error.")
                Throw New COMException(vbCr & vbCr & "Unable to connect to Datastream. Local Internet Proxy Authentication is required. " & vbCr & "Please check your network connectivity to " & vbCr & vbCr & gProtocol & gSERVERADDRESS, -2147220688)
            ElseIf ex.Message.ToLower.Contains("417") Then
                LogToFile(sProcedure, "HTTP 417 error detected, try configuring HTTP 1.0 protocol instead.")
                Throw New COMException(vbCr & vbCr & "Unable to process request header. HTTP Error 417 was returned. " & vbCr & "Please try configuring HTTP 1.0 protocol instead.", -2147220592)
            ElseIf ex.Message.ToLower.Contains("503") Or ex.Message.ToLower.Contains("504") Then
                Try
                    If ex.Message.ToLower.Contains("504") Then
                        LogToFile(sProcedure, "HTTP 504 Gateway Timeout detected, so waiting " & gWAIT504 & " milliseconds to resubmit.")
                        wait(gWAIT504)
                    Else
                        LogToFile(sProcedure, "HTTP 503 Server Unavailable detected, so waiting " & gWAIT503 & " milliseconds to resubmit.")
                        wait(gWAIT503)
                    End If
                    LogToFile(sProcedure, "Retrying active request after waiting...")
                    response = TryCast(request.GetResponse(), HttpWebResponse)
                Catch wex As WebException
                    response = DirectCast(wex.Response, HttpWebResponse)
                End Try
            Else
                response = DirectCast(ex.Response, HttpWebResponse)
            End If
        End Try
        LogToFile(sProcedure, "Process POST response")
        data = response.GetResponseStream()
        reader = New IO.StreamReader(data)
        sResponse = reader.ReadToEnd()
        reader.Close()
        response.Close()
        xmlResponse = New XmlDocument
        Try
            xmlResponse.LoadXml(sResponse)
        Catch ex As Exception
            LogToFile(sProcedure, "Static Data POST response XML Load failure: " & ex.Message)
            alertUser("Static Data POST response XML Load failure: " & vbCr & ex.Message & vbCr & vbCr & "Please enable and check your log file for more detail.")
            LogToFile(sProcedure, "Static Data POST response XML failing XML:" & vbCr & sResponse)
            LogToFile(sProcedure, "Exit")
            gErrorDetail = "Failure loading returned Static Data POST XML"
            Exit Sub
        End Try

        ' On a fault the message is shown. gInfoArray keeps only the codes that
        ' GetDSWSStaticData placed in column 0.
        If xmlResponse.ChildNodes.Item(0).Name = "DSFault" Then
            'DSWS payload establishes a fault has been encountered
            LogToFile(sProcedure, "Fault encountered: " & xmlResponse.SelectSingleNode("//*[local-name()='Message']").InnerText)
            alertUser(xmlResponse.SelectSingleNode("//*[local-name()='Message']").InnerText)
            LogToFile(sProcedure, "Data Fault Trapped:....")
            LogToFile(sProcedure, "Error: " & xmlResponse.SelectSingleNode("//*[local-name()='Message']").InnerText)
            LogToFile(sProcedure, "Exit")
            Exit Sub
        End If
        'no fault is evident so process the response data
        InterpretStaticDataResponse(xmlResponse.SelectSingleNode("//*[local-name()='DataResponse']"))
        LogToFile(sProcedure, "Exit")
        Exit Sub
    End Sub

    ''' <summary>
    ''' For each datatype and symbol, stores the value in gInfoArray or gExtendedArray. Double
    ''' values become numbers and everything else stays text.
    ''' </summary>
    Private Sub InterpretStaticDataResponse(ByVal DataResponseNode As XmlNode)
        'Purpose :  Extracts meta-data from returned response
        'Inputs :   DataResponseNode XmlNode containing returned data response
        'Globals:   None
        'Returns:   None

        Dim sProcedure As String = "Interpret Data Response", _
            DataTypeNodes As XmlNodeList, _
            SymbolNodes As XmlNodeList, _
            DateNodeList As XmlNodeList, _
            DataTypeNode As XmlNode, _
            SymbolNode As XmlNode, _
            sDataType As String, _
            DataValueNode As XmlNode, _
            sData As String = "", _
            i As Integer, _
            j As Integer, _
            DataValues(,) As Object, _
            Symbols(,) As Object

        LogToFile(sProcedure, "Entry")
        'Establish the range of symbols we have been returned
        DateNodeList = DataResponseNode.SelectSingleNode("./*[local-name()='Dates']").ChildNodes
        DataTypeNodes = DataResponseNode.SelectNodes("./*[local-name()='DataTypeValues']/*[local-name()='DSDataTypeResponseValue']")
        For i = 1 To DataTypeNodes.Count
            DataTypeNode = DataTypeNodes(i - 1)
            sDataType = DataTypeNode.SelectSingleNode("./*[local-name()='DataType']").InnerText
            SymbolNodes = DataTypeNode.SelectSingleNode("./*[local-name()='SymbolValues']").ChildNodes
            ReDim DataValues(0 To SymbolNodes.Count - 1, 0)
            ReDim Symbols(0 To SymbolNodes.Count - 1, 0)
            For j = 1 To SymbolNodes.Count
                SymbolNode = SymbolNodes(j - 1)
                DataValueNode = SymbolNode.SelectSingleNode("./*[local-name()='Value']")
                'establish the symbol we are reading
                Symbols(j - 1, 0) = SymbolNode.SelectSingleNode("./*[local-name()='Symbol']").InnerText
                Dim sType As String = SymbolNode.SelectSingleNode("./*[local-name()='Type']").InnerText
                ' A symbol without value children keeps sData at "", because it is cleared
                ' after every symbol.
                If DataValueNode.ChildNodes.Count > 0 Then
                    sData = DataValueNode.ChildNodes(0).InnerText
                End If
                'We only need to transpose the static meta-data once so do it now
                If sType = "Double" And sData <> "NaN" Then
                    ' Val reads "1234.5" as 1234.5 whatever the culture. A Double reported as
                    ' "NaN" is stored as that text.
                    DataValues(j - 1, 0) = Val(sData)
                Else
                    DataValues(j - 1, 0) = sData
                End If
                sData = ""
            Next
            For k As Integer = 0 To Symbols.GetUpperBound(0)
                ' In extended mode the symbol is ignored and each value takes the next
                ' gExtendedArray row. Rows follow the response's datatype order, and the array
                ' was sized for one row per requested datatype.
                If Not gExtendedOutput Then
                    PopulateBasicInfoArray(sDataType, Symbols(k, 0), DataValues(k, 0))
                Else
                    PopulateExtendedInfoArray(sDataType, DataValues(k, 0))
                End If
            Next
        Next


        LogToFile(sProcedure, "Response Data....")
        LogToFile(sProcedure, IIf(gDEBUGNODATA, "[DATA RESPONSE SUPRESSED BY DEBUGNODATA]", DataResponseNode.OuterXml))
        LogToFile(sProcedure, "Exit")
    End Sub

    Private Sub PopulateBasicInfoArray(ByVal dtype As String, _
                                       ByVal series As String, _
                                       ByVal value As String)
        'Purpose :  Stores a returned datatype value for a series in the basic info array
        'Inputs :   dtype = returned datatype
        '           series = returned series code
        '           value = returned value
        'Globals:   gInfoArray(,), gretCategories
        'Returns:   None

        Dim i As Integer, sProcedure As String = "Populate Basic Info"
        Dim v As Boolean = False

        LogToFile(sProcedure, "Dataype: " & dtype & " Series:" & series & " Value: " & value)
        ' Finds the row whose column 0 equals the returned symbol exactly. If no row matches,
        ' i ends at UBound + 1, which is past the last row. The symbol must therefore equal
        ' one of the codes GetDSWSStaticData put in column 0.
        For i = 0 To UBound(gInfoArray)
            If gInfoArray(i, 0) = series Then Exit For
        Next
        ' Categories "11" and "13" are the Warrants and the Bonds and Convertibles codes in
        ' gSeriesCategory. The flag is read from gretCategories on every call. A category
        ' filled in by the TYPE case below therefore only affects datatypes handled after it,
        ' and gBASICDATATYPES lists TYPE ahead of BDATE, TIME, ID and LCDATE.
        If gretCategories(i) = "11" Or gretCategories(i) = "13" Then
            'If the returned category was bonds and warrants then set the var to true so that we re-assign END to ID and LAST to LCDATE at the end (applies for all bond series)
            v = True
            LogToFile(sProcedure, "Series: " & series & " BondFlag raised")
        End If
        Select Case dtype.ToUpper
            Case "TYPE"
                ' TYPE only sets the category when the picker returned none for this series;
                ' an existing category is kept. Unlisted types become "0" (Equities) and
                ' "#N/A" becomes "57" (User Created Timeseries).
                If gretCategories(i) = "" Then
                    Select Case value.ToUpper
                        Case "EQIND"
                            gretCategories(i) = "3"
                        Case "BD"
                            gretCategories(i) = "13"
                        Case "CV"
                            gretCategories(i) = "13"
                        Case "BDIND"
                            gretCategories(i) = "9"
                        Case "BWT"
                            gretCategories(i) = "11"
                        Case "EWT"
                            gretCategories(i) = "11"
                        Case "GSH"
                            gretCategories(i) = "11"
                        Case "OWT"
                            gretCategories(i) = "11"
                        Case "WT"
                            gretCategories(i) = "11"
                        Case "FT"
                            gretCategories(i) = "15"
                        Case "OP"
                            gretCategories(i) = "14"
                        Case "EX"
                            gretCategories(i) = "7"
                        Case "CMD"
                            gretCategories(i) = "6"
                        Case "BDIND"
                            gretCategories(i) = "9"
                        Case "INT"
                            gretCategories(i) = "8"
                        Case "UT"
                            gretCategories(i) = "4"
                        Case "EQ"
                            gretCategories(i) = "0"
                        Case "EC"
                            gretCategories(i) = "12"
                        Case "ES"
                            gretCategories(i) = "12"
                        Case "UCIND"
                            gretCategories(i) = "42"
                        Case "SWAPS"
                            gretCategories(i) = "32"
                        Case "INVT"
                            gretCategories(i) = "5"
                        Case "#N/A"
                            gretCategories(i) = "57"
                        Case Else
                            gretCategories(i) = "0"
                    End Select
                    LogToFile(sProcedure, "Series: " & gretCodes(i) & " TYPE: " & value & " returned. Category code: " & gretCategories(i) & " applied")
                End If
                gInfoArray(i, 7) = ExpandType(value.ToUpper)
                LogToFile(sProcedure, "Series: " & gretCodes(i) & " TYPE: " & value & " returned. Category expansion: " & gInfoArray(i, 7) & " applied")
            Case "NAME"
                gInfoArray(i, 1) = value
            Case "BDATE"
                If Not v Then
                    'Don't return BDATE if a bond or warrant - use ID (End) instead 
                    gInfoArray(i, 2) = TrimDateTime(value)
                End If
            Case "TIME"
                If Not v Then
                    'Don't return TIME if a bond or warrant - use LCDATE (Last) instead 
                    gInfoArray(i, 3) = TrimDateTime(value)
                End If
            Case "GEOGN"
                gInfoArray(i, 4) = value
            Case "DS.CURR"
                If value = "DATATYPE_NOT_FOUND" Then
                    gInfoArray(i, 5) = ""
                Else
                    gInfoArray(i, 5) = value
                End If
            Case "ID"
                ' Bond requests - treated as BDATE
                If v Then
                    'Return ID (End) as BDATE if a bond or warrant
                    gInfoArray(i, 2) = TrimDateTime(value)
                End If
            Case "LCDATE"
                ' Bond requests - treated as TIME
                If v Then
                    'Return LCDATE (Last) as TIME if a bond or warrant
                    gInfoArray(i, 3) = TrimDateTime(value)
                End If
            Case "ESFREQ" ' EC type series do not return a frequency for some inexplicable reason.
                ' Only economics series (category "12") keep the returned frequency, with "NA"
                ' shown as "WEEKLY*". Every other category is set to "D5". Example: category
                ' "12" with "na" gives "WEEKLY*"; category "0" with "M" gives "D5".
                gInfoArray(i, 6) = IIf(gretCategories(i) = "12", IIf(value.ToUpper = "NA", "WEEKLY*", value.ToUpper), "D5")
        End Select
    End Sub

    ''' <summary>
    ''' Fills the instrument with gStaticSeries uppercased and adds one DSDataType per item of
    ''' gStaticDatatypes.
    ''' </summary>
    Private Sub CreateStaticDataRequest(ByRef DataRequestNode As XmlNode)
        'Purpose :  Populates the data request body
        'Inputs :   gStaticSeries, gStaticDatatypes
        'Returns :  XmlNode DataRequestNode
        Dim sDataTypeItem As String, _
            DataType As XmlNode, _
            DataTypes As XmlNode, _
            sProcedure As String = "Create Data Request", _
            DtypeSeparator As String = ","

        LogToFile(sProcedure, "Entry")
        'Populate Request XML
        DataRequestNode.SelectSingleNode("./*[local-name()='Instrument']/*[local-name()='Value']").InnerText = gStaticSeries.ToUpper
        'Populate DataTypes for request XML
        DataTypes = DataRequestNode.SelectSingleNode("./*[local-name()='DataTypes']")
        DataType = DataTypes.SelectSingleNode("./*[local-name()='DSDataType']")
        ' The placeholder DSDataType is detached and kept only as the prototype for the
        ' clones, so the request holds exactly one DSDataType per list item. An empty item,
        ' such as one after a trailing separator, still produces a node with an empty Value.
        DataTypes.RemoveChild(DataType)
        'We need to identify any user specifed separator for passing the datatype request string and apply it or default to ","
        If InStr(gStaticDatatypes, ";") > 0 Then
            DtypeSeparator = ";"
        End If
        LogToFile(sProcedure, "Datatype split character detected: " & DtypeSeparator)
        For Each sDataTypeItem In Split(gStaticDatatypes, DtypeSeparator)
            Dim dataTypeNode As XmlNode = DataType.CloneNode(True)
            dataTypeNode.SelectSingleNode("./*[local-name()='Value']").InnerText = sDataTypeItem.ToUpper
            DataTypes.AppendChild(dataTypeNode)
        Next
        'Populate Date block of XML
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='Kind']").InnerText = "Snapshot"
        ' A Snapshot at LATESTDATE returns one value per datatype; End and Frequency stay
        ' empty.
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='Start']").InnerText = "LATESTDATE"
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='End']").InnerText = ""
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='Frequency']").InnerText = ""
        LogToFile(sProcedure, "Exit")
    End Sub

    ''' <summary>
    ''' Cuts at the first "T": "YYYY-MM-DDThh:mm:ss" becomes "YYYY-MM-DD". Any other text
    ''' containing "T" is cut too, and text without one is returned unchanged.
    ''' </summary>
    Friend Function TrimDateTime(ByVal sInput As String) As String
        'Purpose : Removes the time component from the date string
        'Inputs :  sInput - Date and time string
        'Returns : Date component of the string

        If InStr(sInput, "T") > 0 Then
            TrimDateTime = Mid(sInput, 1, InStr(sInput, "T") - 1)
        Else
            TrimDateTime = sInput
        End If
    End Function

    ''' <summary>
    ''' True only when the upper bounds match and every element matches in order. VB string
    ''' comparison treats Nothing and "" as equal. Both arrays must not be Nothing.
    ''' </summary>
    Friend Function CompareStringArrays(ByVal Array1() As String, _
                                        ByVal Array2() As String) As Boolean
        'Purpose :  Compares the contents of two string arrays
        'Inputs :   Array1(), Array2()
        'Returns:   True or false

        Dim sProcedure As String = "CompareStringArrays", _
            i As Integer

        If Array1.GetUpperBound(0) = Array2.GetUpperBound(0) Then
            For i = 0 To Array1.GetUpperBound(0)
                If Array1(i) <> Array2(i) Then
                    LogToFile(sProcedure, "elements differ: " & Array1(i) & " vs " & Array2(i))
                    Return False
                End If
            Next i
            LogToFile(sProcedure, "arrays match")
            Return True
        Else
            LogToFile(sProcedure, "different number of elements")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns a 10 by 2 Object array of label/value pairs for row objectIdx of gInfoArray.
    ''' Columns 3 and 6 of that row must not be Nothing: IIf evaluates both branches, so ToUpper
    ''' runs on them whichever branch is chosen. Periodicity turns "D5" into "DAILY" and
    ''' uppercases anything else. Freq keeps only the first letter and turns any "D..." into
    ''' "D5": "WEEKLY*" gives "W", "MONTHLY" gives "M", "DAILY" gives "D5".
    ''' </summary>
    Friend Function BuildAttributeArray(ByVal objectIdx As Integer)
        Dim arrayOut As Object = Nothing
        'PurposeS   Builds a static data array of meta data variables from storage array    
        ' gInfoArray(,) = (x,0)Code,(x,1)Name,(x,2)Start,(x,3)Time,(x,4)GeoN,(x,5)Curr,(x,6)Freq,(x,7)Category
        'Create a 2 dimensional array called arrayOut with 10 rows of name/value pairs for the meta data Front End variables
        arrayOut = New Object(9, 1) {} 'Array(0to9,0to1) for Category/Name/start/latest update/geo/currency/frequency/start/end/freq
        '0,x=Category
        arrayOut(0, 0) = "Category"
        arrayOut(0, 1) = gInfoArray(objectIdx, 7)
        '1,x=Name
        arrayOut(1, 0) = "FullName"
        arrayOut(1, 1) = gInfoArray(objectIdx, 1)
        '2,x=Startdate
        arrayOut(2, 0) = "Start_Date"
        arrayOut(2, 1) = gInfoArray(objectIdx, 2)
        '3,x=latest date in series
        arrayOut(3, 0) = "Latest_Update"
        arrayOut(3, 1) = gInfoArray(objectIdx, 3)
        '4,x=geographical location for series
        arrayOut(4, 0) = "Country"
        arrayOut(4, 1) = gInfoArray(objectIdx, 4)
        '5,x=currency for series
        arrayOut(5, 0) = "Currency"
        arrayOut(5, 1) = gInfoArray(objectIdx, 5)
        '6,x=Frequency for series
        arrayOut(6, 0) = "Periodicity"
        'Change - add conversion of returned property daily to lookup property DAILY (for future Excel lookup compatability)
        arrayOut(6, 1) = IIf(gInfoArray(objectIdx, 6) = "D5", "DAILY", gInfoArray(objectIdx, 6).ToUpper)
        '7,x=Startdate - for filter requests
        arrayOut(7, 0) = "Start"
        arrayOut(7, 1) = gInfoArray(objectIdx, 2)
        '8,x=Enddate - for filter requests
        arrayOut(8, 0) = "End"
        ' A latest date of "NA" is replaced by today's date as yyyy-MM-dd, so the End filter
        ' always holds a date string.
        arrayOut(8, 1) = IIf(gInfoArray(objectIdx, 3).ToUpper = "NA", DateTime.Now.ToString("yyyy-MM-dd"), gInfoArray(objectIdx, 3))
        '9,x=Frequency - for filter requests
        arrayOut(9, 0) = "Freq"
        'Change - add conversion of returned property daily to lookup property D5 - for future Excel lookup compatability.
        arrayOut(9, 1) = IIf(Left(gInfoArray(objectIdx, 6).ToUpper, 1) = "D", "D5", Left(gInfoArray(objectIdx, 6).ToUpper, 1))
        Return arrayOut
    End Function

    ''' <summary>
    ''' Column 0 gets a readable label for known datatypes, or the code itself; column 1 gets
    ''' the value. gExtendedElement moves on by one for every value and must stay within the
    ''' rows sized in GetDSWSStaticData.
    ''' </summary>
    Private Sub PopulateExtendedInfoArray(ByVal dtype As String, _
                                           ByVal value As String)
        'Purpose :   Exposes indirect or non-standard datatypes to Excel userspace
        'Inputs :    dtype - returned datatype, value - returned response value
        'Returns:    None

        Dim sProcedure As String = "Populate Extended Info"

        LogToFile(sProcedure, "Arrayindex: " & gExtendedElement & " Dataype: " & dtype & " Value: " & value)

        ' Select the Contributed data type and populate Excel friendly descriptions.
        Select Case dtype.ToUpper
            Case "EADJ"
                gExtendedArray(gExtendedElement, 0) = "Adjustment"
            Case "ECONV"
                gExtendedArray(gExtendedElement, 0) = "Conversion"
            Case "ESRCE"
                gExtendedArray(gExtendedElement, 0) = "Source"
            Case "ESFREQ"
                gExtendedArray(gExtendedElement, 0) = "Frequency"
            Case "DISC"
                gExtendedArray(gExtendedElement, 0) = "Discontinued?"
            Case "EPCLS"
                gExtendedArray(gExtendedElement, 0) = "Primary Classification"
            Case "ESCLS"
                gExtendedArray(gExtendedElement, 0) = "Secondary Classification"
            Case "ESUNT"
                gExtendedArray(gExtendedElement, 0) = "Unit"
            Case Else
                gExtendedArray(gExtendedElement, 0) = dtype
        End Select

        gExtendedArray(gExtendedElement, 1) = value
        gExtendedElement = gExtendedElement + 1

    End Sub

    ''' <summary>
    ''' Returns False when no token is obtained. Otherwise it returns the request's result,
    ''' which is True only when gTimeSeriesInfoArray was filled, including the no-data
    ''' placeholder.
    ''' </summary>
    Friend Function GetDSWSTimeSeriesData() As Boolean

        Dim sProcedure As String = "Get Time Series Data"

        LogToFile(sProcedure, "Entry")
        If ObtainLoginToken() = "FAIL" Then
            alertUser("Your Datastream Access Token is Invalid." & vbCr & "Please try logging in again.")
            LogToFile(sProcedure, "Invalid Token Detected")
            Return False
        Else
            LogToFile(sProcedure, "Invoking DSWS time series data call...")
            'Change - set return value to Boolean to ensure execeution does not complete normally until web request is complete
            GetDSWSTimeSeriesData = GetTimeSeriesData_Rest_Post()
        End If
    End Function

    Private Function GetTimeSeriesData_Rest_Post() As Boolean
        'Purpose :  Requests time series data from DSWS and processes the response
        'Inputs :   None
        'Globals:   gProtocol, gSERVERADDRESS, gTimeSeriesExpressions, gTimeSeriesDatarange, gTimeSeriesInfoArray
        'Returns:   True if the response was interpreted

        Dim sProcedure As String = "GetTimeSeriesData_POST", _
            TimeSeriesRequestBody As Byte(), _
            request As HttpWebRequest, _
            data As Stream, _
            utf8 As UTF8Encoding, _
            sURL As String
        Dim response As HttpWebResponse = Nothing
        Dim docResponse As XmlDocument
        Dim docReaderStream As Stream
        Dim docReader As IO.StreamReader
        Dim docResponseContent As String

        ' False is the default result for every path that does not reach
        ' InterpretTimeSeriesDataResponse.
        GetTimeSeriesData_Rest_Post = False
        LogToFile(sProcedure, "Entry")
        'Build the request url
        sURL = gProtocol & gSERVERADDRESS & gDSWSURL & "GetData"
        Dim xmlDataRequest As New XmlDocument
        Dim RequestRoot As XmlNode
        'Apply the token to the xmldoucment before populating the data request fields
        xmlDataRequest.LoadXml("<DSGetDataRequest xmlns='http://dsws.datastream.com/client/V1/' xmlns:i='http://www.w3.org/2001/XMLSchema-instance'><DataRequest><DataTypes><DSDataType><Properties i:nil='true'/><Value/></DSDataType></DataTypes><Date><End/><Frequency/><Kind/><Start/></Date><Instrument><Properties i:nil='true'/><Value/></Instrument><Tag i:nil='true'/></DataRequest><TokenValue/></DSGetDataRequest>")
        xmlDataRequest.SelectSingleNode("//*[local-name()='TokenValue']").InnerText = URLDecode(gToken)
        RequestRoot = xmlDataRequest.SelectSingleNode("//*[local-name()='DataRequest']")
        CreateTimeSeriesDataRequest(RequestRoot)
        request = TryCast(WebRequest.Create(sURL), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/xml"
        request.Accept = "application/xml"
        request.ProtocolVersion = IIf(gUseHttp10, HttpVersion.Version10, HttpVersion.Version11)
        utf8 = New UTF8Encoding()
        TimeSeriesRequestBody = utf8.GetBytes(xmlDataRequest.OuterXml)
        data = request.GetRequestStream
        data.Write(TimeSeriesRequestBody, 0, TimeSeriesRequestBody.Length)
        data.Close()
        LogToFile(sProcedure, "Submit Time Series Request..")
        Try
            LogToFile(sProcedure, "Extract response...")
            response = TryCast(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException
            LogToFile(sProcedure, "Extract response exception: " & ex.Message)
            If ex.Message.ToLower.Contains("404") Or ex.Message.ToLower.Contains("could not be resolved") Or ex.Response Is Nothing Then
                LogToFile(sProcedure, "Data page can't be found so throwing Error.")
                Throw New COMException(vbCr & vbCr & "Unable to connect to Datastream. " & vbCr & "Please check your network connectivity to " & vbCr & vbCr & gProtocol & gSERVERADDRESS, -2147219381)
            ElseIf ex.Message.ToLower.Contains("407") Then
                LogToFile(sProcedure, "HTTP 407 Authentication required, so throwing Error.")
                Throw New COMException(vbCr & vbCr & "Unable to connect to Datastream. Local Internet Proxy Authentication is required. " & vbCr & "Please check your network connectivity to " & vbCr & vbCr & gProtocol & gSERVERADDRESS, -2147220688)
            ElseIf ex.Message.ToLower.Contains("417") Then
                LogToFile(sProcedure, "HTTP 417 error detected, try configuring HTTP 1.0 protocol instead.")
                Throw New COMException(vbCr & vbCr & "Unable to process request header. HTTP Error 417 was returned. " & vbCr & "Please try configuring HTTP 1.0 protocol instead.", -2147220592)
            ElseIf ex.Message.ToLower.Contains("503") Or ex.Message.ToLower.Contains("504") Then
                Try
                    If ex.Message.ToLower.Contains("504") Then
                        LogToFile(sProcedure, "HTTP 504 Gateway Timeout detected, so waiting " & gWAIT504 & " milliseconds to resubmit.")
                        wait(gWAIT504)
                    Else
                        LogToFile(sProcedure, "HTTP 503 Server Unavailable detected, so waiting " & gWAIT503 & " milliseconds to resubmit.")
                        wait(gWAIT503)
                    End If
                    LogToFile(sProcedure, "Retrying active request after waiting...")
                    response = TryCast(request.GetResponse(), HttpWebResponse)
                Catch wex As WebException
                    response = DirectCast(wex.Response, HttpWebResponse)
                End Try
            Else
                response = DirectCast(ex.Response, HttpWebResponse)
            End If
        End Try
        docResponse = New XmlDocument
        LogToFile(sProcedure, "Process POST response")
        docReaderStream = response.GetResponseStream
        ' The Finally disposes the response stream even on the early Exit Function, which
        ' returns False.
        Try
            docReader = New IO.StreamReader(docReaderStream)
            docResponseContent = docReader.ReadToEnd
            LogToFile(sProcedure, "POST response stream read complete")
            docReader.Close()
            response.Close()
            docReaderStream.Flush()
            Try
                docResponse.LoadXml(docResponseContent)
            Catch e As Exception
                LogToFile(sProcedure, "Time Series POST response XML Load failure: " & e.Message)
                alertUser("Time Series POST response XML Load failure: " & vbCr & e.Message & vbCr & vbCr & "Please enable and check your log file for more detail.")
                LogToFile(sProcedure, "Time Series POST response XML failing XML:" & vbCr & docResponseContent)
                LogToFile(sProcedure, "Exit")
                gErrorDetail = "Failure loading returned Time Series POST XML"
                Exit Function
            End Try
        Finally
            If Not docReaderStream Is Nothing Then
                docReaderStream.Dispose()
            End If
        End Try
        LogToFile(sProcedure, "POST response XML document loaded")
        ' A fault shows its message and returns False, leaving gTimeSeriesInfoArray as it was.
        If docResponse.ChildNodes.Item(0).Name = "DSFault" Then
            'DSWS payload establishes a fault has been encountered
            LogToFile(sProcedure, "Fault encountered: " & docResponse.SelectSingleNode("//*[local-name()='Message']").InnerText)
            alertUser(docResponse.SelectSingleNode("//*[local-name()='Message']").InnerText)
            LogToFile(sProcedure, "Data Fault Trapped:....")
            LogToFile(sProcedure, "Error: " & docResponse.SelectSingleNode("//*[local-name()='Message']").InnerText)
            LogToFile(sProcedure, "Exit")
            Exit Function
        Else
            'no fault is evident so process the response data
            Return InterpretTimeSeriesDataResponse(docResponse.SelectSingleNode("//*[local-name()='DataResponse']"))
        End If
    End Function

    ''' <summary>
    ''' Builds a TimeSeries request for gStaticSeries, the same instrument field the static
    ''' request uses. It adds one DSDataType per expression and the instrument properties.
    ''' </summary>
    Private Sub CreateTimeSeriesDataRequest(ByRef DataRequestNode As XmlNode)
        'Purpose :  Populates the data request body
        'Inputs :   gTimeSeriesExpressions, gTimeSeriesProperties, gTimeSeriesDatarange
        'Returns :  XmlNode DataRequestNode

        Dim sExpressionItem As String, _
            sPropertyItem As Object, _
            sProcedure As String = "Create Time Series Request", _
            FullDataType As XmlNode, _
            DataTypes As XmlNode, _
            ExprSeparator As String = ",", _
            SymbolProperty As XmlNode, _
            PropertyData As XmlDocument


        LogToFile(sProcedure, "Entry")
        'Populate Request XML
        DataRequestNode.SelectSingleNode("./*[local-name()='Instrument']/*[local-name()='Value']").InnerText = gStaticSeries.ToUpper
        LogToFile(sProcedure, "Request Series: " & gStaticSeries.ToUpper)
        'Populate DataTypes for request XML
        DataTypes = DataRequestNode.SelectSingleNode("./*[local-name()='DataTypes']")
        FullDataType = DataTypes.SelectSingleNode("./*[local-name()='DSDataType']")
        'We need to identify any user specifed separator for passing the expression request string and apply it or default to ","
        DataTypes.RemoveChild(FullDataType)
        If InStr(gTimeSeriesExpressions, ";") > 0 Then
            ExprSeparator = ";"
        End If
        LogToFile(sProcedure, "Expression split character detected: " & ExprSeparator)
        For Each sExpressionItem In Split(gTimeSeriesExpressions, ExprSeparator)
            Dim dataTypeNode As XmlNode = FullDataType.CloneNode(True)
            dataTypeNode.SelectSingleNode("./*[local-name()='Value']").InnerText = sExpressionItem.ToUpper
            LogToFile(sProcedure, "Request Datatype: " & sExpressionItem.ToUpper)
            DataTypes.AppendChild(dataTypeNode)
        Next
        'Populate Date block of XML
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='Kind']").InnerText = "TimeSeries"
        ' gTimeSeriesDataRange needs at least three entries: 0 is the frequency (sent
        ' uppercased), 1 the start and 2 the end (both sent as given).
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='Start']").InnerText = gTimeSeriesDataRange(1)
        LogToFile(sProcedure, "Request StartDate: " & gTimeSeriesDataRange(1))
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='End']").InnerText = gTimeSeriesDataRange(2)
        LogToFile(sProcedure, "Request EndDate: " & gTimeSeriesDataRange(2))
        DataRequestNode.SelectSingleNode("./*[local-name()='Date']/*[local-name()='Frequency']").InnerText = gTimeSeriesDataRange(0).ToUpper
        LogToFile(sProcedure, "Request Frequency: " & gTimeSeriesDataRange(0))
        'Use a stub xml document to generate the correct xmlnode to add for each property
        PropertyData = New XmlDocument
        PropertyData.LoadXml("<DSStringObjectKVPair xmlns='http://dsws.datastream.com/client/V1/' xmlns:i='http://www.w3.org/2001/XMLSchema-instance'><Key/><Value i:nil='true'/></DSStringObjectKVPair>")
        'Populate Property items in request object
        If Len(gTimeSeriesProperties) > 0 Then
            LogToFile(sProcedure, "Extracting properties from string: " & gTimeSeriesProperties)
            SymbolProperty = DataRequestNode.SelectSingleNode("./*[local-name()='Instrument']/*[local-name()='Properties']")
            ' The xsi nil attribute is removed before children are added, otherwise the
            ' Properties element would still be declared nil.
            SymbolProperty.Attributes.RemoveNamedItem("nil", "http://www.w3.org/2001/XMLSchema-instance")
            ' Properties are split on "," only, unlike expressions. The default gives two
            ' pairs, "IsSymbolset" and "ReturnName", each with a nil Value.
            For Each sPropertyItem In Split(gTimeSeriesProperties, ",")
                Dim dataPropertyNode As XmlNode = PropertyData.ChildNodes.Item(0).CloneNode(True)
                dataPropertyNode.SelectSingleNode("./*[local-name()='Key']").InnerText = sPropertyItem
                ' ImportNode is needed because the pair was built in PropertyData, a separate
                ' document.
                SymbolProperty.AppendChild(SymbolProperty.OwnerDocument.ImportNode(dataPropertyNode, True))
            Next
        End If
        'we always want to have data in the sheet relating to code/pricing currency and convenenction (returnName property per datatype)
        LogToFile(sProcedure, "Inserting Datatype ReturnName property")
        ' SelectSingleNode returns only the first DSDataType, so ReturnName is added to the
        ' first requested expression alone. It is added even when gTimeSeriesProperties is
        ' empty.
        SymbolProperty = DataRequestNode.SelectSingleNode("./*[local-name()='DataTypes']/*[local-name()='DSDataType']/*[local-name()='Properties']")
        SymbolProperty.Attributes.RemoveNamedItem("nil", "http://www.w3.org/2001/XMLSchema-instance")
        Dim datatypePropertyNode As XmlNode = PropertyData.ChildNodes.Item(0).CloneNode(True)
        datatypePropertyNode.SelectSingleNode("./*[local-name()='Key']").InnerText = "ReturnName"
        SymbolProperty.AppendChild(SymbolProperty.OwnerDocument.ImportNode(datatypePropertyNode, True))
        LogToFile(sProcedure, "Exit")
    End Sub

    ''' <summary>
    ''' Fills gTimeSeriesInfoArray with date text in column 0 and values in column 1. It also
    ''' sets gTimeSeriesReturnFrequency, gTimeSeriesDescription and gReturnDataAsAlpha. With no
    ''' dates it builds a no-data placeholder or reports the error.
    ''' </summary>
    Private Function InterpretTimeSeriesDataResponse(ByVal DataResponseNode As XmlNode) As Boolean
        'Purpose :  Extracts time series data from returned response
        'Inputs :   DataResponseNode XmlNode containing returned data response
        'Globals:   gTimeSeriesInfoArray
        'Returns:   True if data (or a no data array) was produced

        Dim sProcedure As String = "Interpret Time Series Data Response", _
            AdditionalResponseNodes As XmlNodeList, _
            AdditionalResponseNode As XmlNode, _
            DateNodeList As XmlNodeList, _
            DataTypeNodes As XmlNodeList, _
            SymbolNodes As XmlNodeList, _
            SymbolNode As XmlNode, _
            DataTypeNode As XmlNode, _
            DescriptionNode As XmlNode, _
            DescriptionNodes As XmlNodeList, _
            sExpression As String, _
            sCurrency As String, _
            sStringValue As String, _
            sElementDataType As String, _
            DataValueNodes As XmlNodeList, _
            sDataValue As String = "", _
            dDecodedDate As DateTime, _
            sDate As String, _
            iCount As Integer, _
            iDateCount As Integer, _
            iSymbolCount As Integer, _
            iValueCount As Integer, _
            sDateString() As Object, _
            lIntervals As Long, _
            dIntLevel As DateInterval, _
            TimeSeriesData() As Object = {}

        LogToFile(sProcedure, "Entry")
        'Check the desired frequency from the additional property updates - respecify if required to aovid excel error
        AdditionalResponseNodes = DataResponseNode.SelectNodes("./*[local-name()='AdditionalResponses']/*[local-name()='DSStringObjectKVPair']")
        For iCount = 1 To AdditionalResponseNodes.Count
            AdditionalResponseNode = AdditionalResponseNodes(iCount - 1)
            If AdditionalResponseNode.ChildNodes.Count > 0 Then
                For iFrequency As Integer = 0 To AdditionalResponseNode.ChildNodes.Count - 1
                    ' The "frequency" key must not be the last child, since the value is read
                    ' from the next index.
                    If AdditionalResponseNode.ChildNodes.Item(iFrequency).InnerText.ToLower = "frequency" Then
                        ' The frequency is the child that follows the one whose text is
                        ' "frequency". When the two match, both IIf branches give the same
                        ' uppercased text, so the result is always the server's frequency in
                        ' upper case. Example: requested "m", returned "M" gives "M".
                        gTimeSeriesReturnFrequency = IIf(gTimeSeriesDataRange(0).ToUpper = AdditionalResponseNode.ChildNodes.Item(iFrequency + 1).InnerText.ToUpper, gTimeSeriesDataRange(0).ToUpper, AdditionalResponseNode.ChildNodes.Item(iFrequency + 1).InnerText.ToUpper)
                        Exit For
                    End If
                Next
            End If
        Next iCount
        'Obtain data start point and transpose co-ordinates into a string array for memory storage.
        'Review all the return data nodes and locate the ReturnName nodes to identify a matching datatype name 
        gTimeSeriesDescription = ""
        gReturnDataAsAlpha = False
        DescriptionNodes = DataResponseNode.SelectNodes("./*[local-name()='SymbolNames']/*[local-name()='DSStringKVPair']")
        If DescriptionNodes.Count > 0 Then
            DescriptionNode = DescriptionNodes(0)
            ' The description is the first SymbolNames value, then " - ", then the first
            ' DataTypeNames value, all uppercased. "abc" and "xyz" give "ABC - XYZ". Without a
            ' symbol name it starts with " - ".
            If DescriptionNode.ChildNodes.Count = 2 Then
                'We have a description as with any node there is always a Key node and a value mode.
                'ensure any property with the name Instrument is converted to the user devised name.
                gTimeSeriesDescription = DescriptionNode.ChildNodes.Item(1).InnerText.ToUpper
                LogToFile(sProcedure, "Extracted Time Series Description: " & gTimeSeriesDescription)
            End If
        End If
        'Ensure that any additional description from the Index MNEM is appended to the description
        DescriptionNodes = DataResponseNode.SelectNodes("./*[local-name()='DataTypeNames']/*[local-name()='DSStringKVPair']")
        If DescriptionNodes.Count > 0 Then
            DescriptionNode = DescriptionNodes(0)
            If DescriptionNode.ChildNodes.Count = 2 Then
                'We have a description as with any node there is always a Key node and a value mode.
                'ensure any property with the name Instrument is converted to the user devised name.
                gTimeSeriesDescription = gTimeSeriesDescription & " - " & DescriptionNode.ChildNodes.Item(1).InnerText.ToUpper
                LogToFile(sProcedure, "Extracted Time Series Description updated: " & gTimeSeriesDescription)
            End If
        End If
        DateNodeList = DataResponseNode.SelectSingleNode("./*[local-name()='Dates']").ChildNodes
        'Replace the process to load the dates when there are no date Nodes to tackle the sparse SNAPSHOT and error handling
        DataTypeNodes = DataResponseNode.SelectNodes("./*[local-name()='DataTypeValues']/*[local-name()='DSDataTypeResponseValue']")
        If DateNodeList.Count > 0 Then
            ' Rows run from 0 to Count, one more than there are dates; the last row is left
            ' empty.
            ReDim gTimeSeriesInfoArray(0 To DateNodeList.Count, 0 To 1)
            'Populate The Date column to the upper dimension of the data returned
            ReDim sDateString(0 To DateNodeList.Count - 1)
            For iCount = 1 To DateNodeList.Count
                sDate = DateNodeList(iCount - 1).InnerText
                ' Keeps characters 1-4, 6-7 and 9-10 joined by "-". "YYYY-MM-DDThh:mm:ss"
                ' becomes "YYYY-MM-DD".
                sDateString(iCount - 1) = Mid(sDate, 1, 4) & "-" & Mid(sDate, 6, 2) & "-" & Mid(sDate, 9, 2)
            Next
            'Copy date values to the output array (row=0, col=1 use String array for dates)
            For iDateCount = 0 To UBound(sDateString)
                gTimeSeriesInfoArray(iDateCount, 0) = sDateString(iDateCount)
            Next iDateCount
            For iValueCount = 1 To DataTypeNodes.Count
                DataTypeNode = DataTypeNodes(iValueCount - 1)
                sExpression = DataTypeNode.SelectSingleNode("./*[local-name()='DataType']").InnerText
                SymbolNodes = DataTypeNode.SelectSingleNode("./*[local-name()='SymbolValues']").ChildNodes
                'Read the value nodes for all the symbolname entries
                For iSymbolCount = 1 To SymbolNodes.Count
                    SymbolNode = SymbolNodes(iSymbolCount - 1)
                    sStringValue = SymbolNode.SelectSingleNode("./*[local-name()='Symbol']").InnerText
                    sCurrency = SymbolNode.SelectSingleNode("./*[local-name()='Currency']").InnerText
                    sElementDataType = SymbolNode.SelectSingleNode("./*[local-name()='Type']").InnerText
                    LogToFile(sProcedure, "DataType: " & sExpression & " Symbol: " & sStringValue & " Currncy: " & sCurrency & " Value Type: " & sElementDataType)
                    ' Once gReturnDataAsAlpha is set it stays on for the later symbols of the
                    ' same response, so their values are also handled as text.
                    If sElementDataType = "ObjectArray" Or sElementDataType = "DateTimeArray" Then
                        'If we have any object or dstetieme array types then we always set the return data in the cell as Alpha as the objects/date strings are returned in ISO 860 format
                        gReturnDataAsAlpha = True
                        LogToFile(sProcedure, String.Format("Alpha value type detected. Returned date strings will be converted to current culture: {0}", System.Globalization.CultureInfo.CurrentCulture))
                    End If
                    DataValueNodes = SymbolNode.SelectSingleNode("./*[local-name()='Value']").ChildNodes
                    ' TimeSeriesData is reallocated for every symbol, so only the last
                    ' datatype/symbol pair processed reaches column 1; the output holds a
                    ' single value column. It has Count + 1 slots, and the last is never
                    ' written.
                    ReDim TimeSeriesData(DataValueNodes.Count)
                    'Read the value nodes for all the days in the returned dates nodes
                    For iDateCount = 1 To DataValueNodes.Count
                        sDataValue = DataValueNodes(iDateCount - 1).InnerText
                        ' Doubles other than "NaN" go through Val, which always reads "." as
                        ' the decimal point. "NaN" falls through to the text branch.
                        If sElementDataType = "DoubleArray" And sDataValue <> "NaN" Then
                            'Ensure we return a Double if we have a double array - used to be in ExpressionType Check but is now independent of the type - expressiontype can vary for each element
                            TimeSeriesData(iDateCount - 1) = Val(sDataValue)
                        Else
                            ' In alpha mode an empty value becomes gDefaultNAString. A value
                            ' matching either date pattern is stored as its Date part;
                            ' assigning that Date to a String formats it with the current
                            ' culture, and a midnight time prints as the date alone.
                            If gReturnDataAsAlpha Then
                                'provide date formt back to interface to tread array as text objects/
                                If sDataValue = "" Then
                                    'We have no data to report so make returned value null#N/A
                                    sDataValue = gDefaultNAString
                                ElseIf DateTime.TryParseExact(sDataValue, "yyyy-MM-ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dDecodedDate) OrElse _
                                DateTime.TryParseExact(sDataValue, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dDecodedDate) Then
                                    'If the returned data is a date then use the short date format to write to the cell by stripping time form the returned string
                                    sDataValue = dDecodedDate.Date

                                    'You can mix formats in Excel if required. As we have ISO 860 returned datae strings we could convert to US on UK date format
                                    'ISO 8601 and XML dates are always internationally compatible and unamnbigous as they are yyyy-mm-ddThh:mm.ssZ (YYY-MM-DD for Metastock) so 1969-09-01 = 1st Sept 1969 cf 9th Jan 1969 US/UK
                                End If
                            End If
                            TimeSeriesData(iDateCount - 1) = sDataValue
                        End If
                    Next iDateCount
                Next iSymbolCount
            Next iValueCount
            ' Copies up to UBound(TimeSeriesData), which must not exceed the rows sized from
            ' the date list.
            For iDateCount = 0 To UBound(TimeSeriesData)
                'Copy the values to the output array (col=1)
                gTimeSeriesInfoArray(iDateCount, 1) = TimeSeriesData(iDateCount)
            Next iDateCount
        Else
            '==================================================================================================================
            'When date values werent returned (Quamnt errors) handle the situtation gracefully.
            'shortcircuit to SNAPSHOT to convert json into arrays by copying the DataType tree
            LogToFile(sProcedure, "No Date Nodes found - checking for an error")
            ' This branch assumes at least one datatype node, one symbol node and one value
            ' node are present.
            SymbolNodes = DataTypeNodes(0).SelectSingleNode("./*[local-name()='SymbolValues']").ChildNodes
            SymbolNode = SymbolNodes(0)
            sStringValue = SymbolNode.SelectSingleNode("./*[local-name()='Symbol']").InnerText
            sElementDataType = SymbolNode.SelectSingleNode("./*[local-name()='Type']").InnerText
            DataValueNodes = SymbolNode.SelectSingleNode("./*[local-name()='Value']").ChildNodes
            If sElementDataType.ToLower = "error" Then
                sDataValue = DataValueNodes(0).InnerText
                ' The error text is matched, ignoring case, as a substring against each of the
                ' three no-data constants.
                If InStr(sDataValue.ToLower, gNODATA.ToLower) > 0 Or InStr(sDataValue.ToLower, gNOECONOMICDATA.ToLower) > 0 Or InStr(sDataValue.ToLower, gNODATATORETURN.ToLower) > 0 Then
                    ' A frequency other than D, W, M, Q or Y leaves dIntLevel at its default,
                    ' DateInterval.Year.
                    LogToFile(sProcedure, "No Data Available detected")
                    '==========================================================================
                    'We have a NO DATA situation and need to produce a valid filter data array
                    'Calculate the number of datatypes to be populated based on request
                    Select Case gTimeSeriesDataRange(0).ToUpper
                        Case "D"
                            dIntLevel = DateInterval.Day
                        Case "W"
                            dIntLevel = DateInterval.WeekOfYear
                        Case "M"
                            dIntLevel = DateInterval.Month
                        Case "Q"
                            dIntLevel = DateInterval.Quarter
                        Case "Y"
                            dIntLevel = DateInterval.Year
                    End Select
                    ' A relative start or end, or BDATE, is not a date and leaves lIntervals at 0.
                    If IsDate(gTimeSeriesDataRange(1)) And IsDate(gTimeSeriesDataRange(2)) Then
                        ' DateDiff counts period boundaries crossed, so one is added to count both
                        ' ends. A start in one month and an end two months later gives 2, hence 3
                        ' rows at "M". Daily ranges are recounted afterwards with Work_Days,
                        ' replacing this figure.
                        lIntervals = DateDiff(dIntLevel, DateValue(gTimeSeriesDataRange(1)), DateValue(gTimeSeriesDataRange(2)), FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                        'Weekly series can contain sat to Sat, sun to sun+ mon -> fri so adjust weekly count as appropriate
                        If gTimeSeriesDataRange(0).ToUpper = "W" Then
                            ' Weekly counts gain one only when either end falls on a Saturday or
                            ' Sunday.
                            If DateValue(gTimeSeriesDataRange(1)).DayOfWeek = DayOfWeek.Saturday Or DateValue(gTimeSeriesDataRange(1)).DayOfWeek = DayOfWeek.Sunday Or DateValue(gTimeSeriesDataRange(2)).DayOfWeek = DayOfWeek.Saturday Or DateValue(gTimeSeriesDataRange(2)).DayOfWeek = DayOfWeek.Sunday Then
                                lIntervals = lIntervals + 1
                            End If
                        Else
                            lIntervals = lIntervals + 1
                        End If

                        'Work days handles the increased overid for the added number of saturdays and sundays on dail
                        If gTimeSeriesDataRange(0).ToUpper = "D" Then lIntervals = Work_Days(gTimeSeriesDataRange(1), gTimeSeriesDataRange(2))
                    End If
                    ' A range holding no period, such as a weekend at "D", still gets the row
                    ' that labels the placeholder.
                    If lIntervals < 1 Then lIntervals = 1
                    LogToFile(sProcedure, "Number of calculated observations: " & lIntervals.ToString & " at frequency: " & gTimeSeriesDataRange(0).ToUpper)
                    ' Sized to lIntervals + 1 rows, but the loop fills only lIntervals of
                    ' them. Example with 3: ("NO DATA AVAILABLE", "#N/A"), (2, "#N/A"), (3,
                    ' "#N/A"), then an empty row.
                    ReDim gTimeSeriesInfoArray(lIntervals, 1)
                    'Populate the calculated filtered data array with N/a and messages
                    For iDateCount = 1 To lIntervals
                        gTimeSeriesInfoArray(iDateCount - 1, 0) = IIf(iDateCount = 1, gNODATA, iDateCount)
                        gTimeSeriesInfoArray(iDateCount - 1, 1) = gDefaultNAString
                    Next iDateCount
                    'Display a message back to the user.
                    alertUser("The series " & sStringValue & " returned no data from DatastreamEDX: " & vbCr & sDataValue)
                    LogToFile(sProcedure, "Returning a null array of " & lIntervals & " values.")
                    ' Returns True so the caller lays out the placeholder rows like real data.
                    Return True
                Else
                    'If we have no data available we don't need to trap bad data request messages from the DSWS system


                    LogToFile(sProcedure, "Data retrieval error raised: " & sDataValue)
                    gErrorDetail = sDataValue
                    alertUser("The series " & sStringValue & " returned an error from DatastreamEDX: " & vbCr & sDataValue)
                End If
            Else
                'If we have no data to return but no error message, there is a problem with the data so do an alert.
                gErrorDetail = sDataValue
                alertUser("The requested series " & sStringValue & " returned the following message from DatastreamEDX: " & vbCr & sDataValue)
                LogToFile(sProcedure, "Unexpected data retreival message trapped: " & sDataValue)
            End If
            ' Any other error sets gErrorDetail, leaves an empty array and returns False.
            ReDim gTimeSeriesInfoArray(-1, -1) 'Redimension array to zero elements
            Return False
        End If
        LogToFile(sProcedure, "Time Series Response Data....")
        LogToFile(sProcedure, IIf(gDEBUGNODATA, "[DATA RESPONSE SUPRESSED BY DEBUGNODATA]", DataResponseNode.OuterXml))
        LogToFile(sProcedure, "Exit")
        Return True
    End Function

    ''' <summary>
    ''' Expects an uppercased code. An unknown code is logged and returned unchanged, so column
    ''' 7 always receives text.
    ''' </summary>
    Private Function ExpandType(ByVal sTYPE As String) As String
        'Purpose :  Retrieve the datatype full description from the TYPE codeName
        'Inputs :   sTYPE - instrument type code
        'Returns:   Type description
        Select Case sTYPE
            Case "ABS"
                ExpandType = "Asset Backed Security"
            Case "ADR"
                ExpandType = "American Depository Receipt"
            Case "BD"
                ExpandType = "Bond"
            Case "BDIND"
                ExpandType = "Bond Index"
            Case "BWT" 'Change - superseded TYPE value of wts (CDW, CGW, MCG etc)
                ExpandType = "Bond Warrant"
            Case "CF"
                ExpandType = "Closed End Fund"
            Case "CMD"
                ExpandType = "Commodity"
            Case "CON"
                ExpandType = "Constant"
            Case "CPRF"
                ExpandType = "Convertible Preference Shares"
            Case "CV"
                ExpandType = "Bond Convertible"
            Case "EC"
                ExpandType = "Economic Series"
            Case "EQ"
                ExpandType = "Equity"
            Case "EQIND"
                ExpandType = "Equity Index"
            Case "ES" 'Homeland security and edgar now use ES for defined sets .USER, BMW1 etc
                ExpandType = "US Indices"
            Case "ET"
                ExpandType = "Exchange Traded Funds"
            Case "ETC"
                ExpandType = "Exchange Traded Commodity"
            Case "ETN"
                ExpandType = "Exchange Traded Note"
            Case "EWT"
                ExpandType = "Equity Warrant"
            Case "EX"
                ExpandType = "Exchange Rate"
            Case "FT"
                ExpandType = "Future"
            Case "FUN"
                ExpandType = "Function"
            Case "GDR"
                ExpandType = "Global Depositary Receipt"
            Case "GSH" 'Change - due to German exchange structure
                ExpandType = "German Equity Warrant" 'SHARES ON INDEX / INDEX WSRRANT
            Case "INT"
                ExpandType = "Interest Rate"
            Case "INVT"
                ExpandType = "Investment Trust"
            Case "JDC"
                ExpandType = "Japanese - Data Channel"
            Case "KDC"
                ExpandType = "Korean - Data Channel"
            Case "LIST"
                ExpandType = "List"
            Case "OP"
                ExpandType = "Option"
            Case "OWT" 'Change - multiple subtypes existing (CIW, FTW)
                ExpandType = "Other Warrant"
            Case "PREF"
                ExpandType = "Bond Preference Shares Financial"
            Case "PRFI"
                ExpandType = "Bond Preference Shares Industrial"
            Case "RTIND"
                ExpandType = "Realtime Indices"
            Case "SWAPS"
                ExpandType = "Swaps"
            Case "UC"
                ExpandType = "User Created Series"
            Case "UCIND"
                ExpandType = "User Created Indices"
            Case "UT"
                ExpandType = "Unit Trust"
            Case "WS"
                ExpandType = "Worldscope Datatype"
            Case "WT" 'Change - superseded TYPE value of wts (CDW, CGW, MCG etc)
                ExpandType = "Warrant"
            Case Else
                LogToFile("ExpandType", "Unidentified Instrument TYPE mapping: " & sTYPE)
                ExpandType = sTYPE
        End Select

    End Function

    Private Function Work_Days(ByVal BegDate As Object, _
                               ByVal EndDate As Object) As Long
        'PurposeS   Determines the number of work days between 2 Dates.
        'Inputs :   BegDate, EndDate
        'Returns:   Number of work days between 2 Dates.
        Dim WX, WD
        Dim sProcedure As String = "Calculate Workdays"

        LogToFile(sProcedure, "Entry")
        ' Any failure, such as a value CDate cannot convert, goes to errexit and returns 0.
        On Error GoTo errexit
        LogToFile(sProcedure, "Start Date: " & BegDate.ToString & " End Date: " & EndDate.ToString)

        ' DateDiff "w" gives the whole weeks between the dates. The loop then counts weekdays
        ' from BegDate plus those weeks through EndDate inclusive. Example: Monday to the
        ' Friday of the following week gives WX = 1, the loop counts Monday to Friday = 5, and
        ' the total is 1 x 5 + 5 = 10.
        BegDate = CDate(BegDate)
        EndDate = CDate(EndDate)
        'First determine number of weeks between the dates
        WX = DateDiff("w", BegDate, EndDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        WD = DateAdd("ww", WX, BegDate)
        'Now determine the number of working days in the partial weeks
        Work_Days = 0
        'Loop to determine the number of workdays in the partial week
        While (Not WD > EndDate)
            ' The weekend test uses the day number, which does not depend on the culture.
            If Not ((Weekday(WD) = vbSunday) Or (Weekday(WD) = vbSaturday)) Then
                Work_Days = Work_Days + 1 'Ad another workday
            End If
            WD = DateAdd("d", 1, WD)
        End While
        LogToFile(sProcedure, "Working days calculated: " & WX * 5 + Work_Days)
        ' The normal path returns here, so errexit runs only on an error.
        Return WX * 5 + Work_Days
errexit:
        LogToFile(sProcedure, "Error raised: " & Err.Description)
        Return 0
    End Function

    Private Sub wait(ByVal interval As Integer)
        'Non-blocking wait function taken from http://visualbasic.about.com/od/usingvbnet/a/wait-function.htm

        Dim sw As New Stopwatch
        sw.Start()
        ' DoEvents pumps the message loop during the wait. The UI stays responsive, and other
        ' event handlers can run, including ones that call into this module, before the retry.
        Do While sw.ElapsedMilliseconds < interval
            Application.DoEvents()
        Loop
        sw.Stop()
    End Sub

#End Region

End Module
