' Stand-in for the DSWS web service, which cannot be reached here: an HttpListener on 127.0.0.1
' that answers the token, GetData and series picker page requests that DatastreamEDX makes,
' from the accounts and series in dsws-data.xml beside it. Start it with the port as argument.
Public Class DswsServer

    Private Const InvalidCode As String = "$$""ER"", E100, INVALID CODE OR EXPRESSION ENTERED, "
    Private Const NoData As String = "$$""ER"", 2380, NO DATA AVAILABLE"
    Private ReadOnly data As XElement
    Private ReadOnly listener As New HttpListener
    Private ReadOnly tokens As New HashSet(Of String)

    Public Shared Sub Main(args() As String)
        Dim server As New DswsServer(CInt(args(0)))
        Console.WriteLine("DSWS stand-in listening on http://127.0.0.1:" & args(0) & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub New(port As Integer)
        data = XElement.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dsws-data.xml"))
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim worker As New Threading.Thread(AddressOf Listen)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Sub Listen()
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Dim query = context.Request.QueryString
            Dim body As String
            Dim contentType As String = "application/xml"
            Select Case context.Request.Url.AbsolutePath
                Case "/dswsclient/V1/DSService.svc/rest/Token"
                    body = TokenReply(query("username"), query("password")).ToString(SaveOptions.DisableFormatting)
                Case "/dswsclient/V1/DSService.svc/rest/GetData"
                    body = GetDataReply(XElement.Load(context.Request.InputStream)).ToString(SaveOptions.DisableFormatting)
                Case "/dswsclient/SeriesLookupHost.aspx"
                    body = PickerPage(query("token"), query("returnUrl"), query("nav_category"))
                    contentType = "text/html"
                Case Else
                    body = Fault("No such service: " & context.Request.Url.AbsolutePath).ToString(SaveOptions.DisableFormatting)
            End Select
            ' A fault goes out with an error status, as a web service reports it.
            context.Response.StatusCode = If(body.StartsWith("<DSFault"), 400, 200)
            context.Response.ContentType = contentType
            Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(body)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    Private Function Fault(message As String) As XElement
        Return <DSFault><Code>Fault</Code><Message><%= message %></Message></DSFault>
    End Function

    ' A new token, valid for 24 hours, for a user and password that match an account.
    Private Function TokenReply(username As String, password As String) As XElement
        For Each account As XElement In data.Elements("account")
            If account.@username = username AndAlso account.@password = password Then
                Dim token As String = Guid.NewGuid().ToString("N")
                tokens.Add(token)
                Return <DSGetTokenResponse>
                           <Properties/>
                           <TokenExpiry><%= Date.UtcNow.AddHours(24).ToString("yyyy-MM-ddTHH:mm:ssZ") %></TokenExpiry>
                           <TokenValue><%= token %></TokenValue>
                       </DSGetTokenResponse>
            End If
        Next
        Return Fault("Invalid username or password")
    End Function

    Private Function GetDataReply(request As XElement) As XElement
        ' Only membership in tokens is checked, so a token keeps working for as long as the
        ' process runs, even past the TokenExpiry it was issued with; the DSWS service refuses a
        ' token once it has expired.
        If Not tokens.Contains(request.<TokenValue>.Value) Then Return Fault("Invalid token")
        Dim dataRequest = request.<DataRequest>
        Dim codes() As String = dataRequest.<Instrument>.<Value>.Value.Split(","c)
        Dim datatypes = dataRequest.<DataTypes>.<DSDataType>.<Value>.Select(Function(v) v.Value).ToList()
        Dim dates = dataRequest.<Date>
        If dates.<Kind>.Value = "Snapshot" Then Return Snapshot(codes, datatypes)
        ' A time series request is answered here for its first code and first datatype only, and
        ' the rest are dropped; the DSWS service answers every code and datatype it is asked for.
        Return TimeSeries(codes(0), datatypes(0), dates.<Frequency>.Value, dates.<Start>.Value, dates.<End>.Value)
    End Function

    Private Function FindSeries(code As String) As XElement
        Return data.Elements("series").FirstOrDefault(Function(s) s.@code = code)
    End Function

    Private Function FindField(series As XElement, name As String) As XElement
        Return series.Elements("field").FirstOrDefault(Function(f) f.@name = name)
    End Function

    ' One value per requested datatype and code, in the order asked.
    Private Function Snapshot(codes() As String, datatypes As List(Of String)) As XElement
        Return <DSGetDataResponse>
                   <DataResponse>
                       <AdditionalResponses/>
                       <DataTypeNames/>
                       <DataTypeValues>
                           <%= From datatype In datatypes Select
                               <DSDataTypeResponseValue>
                                   <DataType><%= datatype %></DataType>
                                   <SymbolValues><%= From code In codes Select FieldValue(code, datatype) %></SymbolValues>
                               </DSDataTypeResponseValue> %>
                       </DataTypeValues>
                       <Dates><dateTime><%= Date.Today.ToString("yyyy-MM-ddT00:00:00") %></dateTime></Dates>
                       <SymbolNames/>
                   </DataResponse>
               </DSGetDataResponse>
    End Function

    Private Function FieldValue(code As String, datatype As String) As XElement
        Dim series As XElement = FindSeries(code)
        If series Is Nothing Then Return SymbolValue(code, "", "Error", InvalidCode & code)
        Dim field As XElement = FindField(series, datatype)
        If field Is Nothing Then Return SymbolValue(code, "", "Error", "DATATYPE_NOT_FOUND")
        Dim number As Double, day As Date
        If Double.TryParse(field.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
            Return SymbolValue(code, "", "Double", field.Value)
        ElseIf Date.TryParseExact(field.Value, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, day) Then
            Return SymbolValue(code, "", "DateTime", field.Value & "T00:00:00")
        End If
        Return SymbolValue(code, "", "String", field.Value)
    End Function

    Private Function SymbolValue(code As String, currency As String, type As String, value As Object) As XElement
        Return <DSSymbolResponseValue>
                   <Currency><%= currency %></Currency>
                   <Symbol><%= code %></Symbol>
                   <Type><%= type %></Type>
                   <Value><%= value %></Value>
               </DSSymbolResponseValue>
    End Function

    ' The error answer of a time series request: no dates and one Error value.
    Private Function SeriesError(code As String, message As String) As XElement
        Return <DSGetDataResponse>
                   <DataResponse>
                       <AdditionalResponses/>
                       <DataTypeNames/>
                       <DataTypeValues>
                           <DSDataTypeResponseValue>
                               <DataType/>
                               <SymbolValues><%= SymbolValue(code, "", "Error", message) %></SymbolValues>
                           </DSDataTypeResponseValue>
                       </DataTypeValues>
                       <Dates/>
                       <SymbolNames/>
                   </DataResponse>
               </DSGetDataResponse>
    End Function

    ' Moves a date by count periods of a frequency (D, W, M, Q or Y).
    Private Function Shift(day As Date, frequency As String, count As Integer) As Date
        Select Case frequency
            Case "D" : Return day.AddDays(count)
            Case "W" : Return day.AddDays(7 * count)
            Case "M" : Return day.AddMonths(count)
            Case "Q" : Return day.AddMonths(3 * count)
            Case Else : Return day.AddYears(count)
        End Select
    End Function

    ' A date, a year, BDATE, LATESTDATE or a relative date such as -5Y, taken from anchor.
    Private Function ResolveDate(text As String, series As XElement, firstDate As Date, latestDate As Date, anchor As Date, isEnd As Boolean) As Date
        Dim count As Integer
        text = text.Trim.ToUpper
        If text = "" Then Return If(isEnd, latestDate, firstDate)
        If text = "BDATE" Then
            Dim baseDate As Date
            Return If(Date.TryParse(FindField(series, "BDATE")?.Value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, baseDate), baseDate, firstDate)
        End If
        If text = "LATESTDATE" Then Return latestDate
        If Integer.TryParse(text.Substring(0, text.Length - 1), count) AndAlso "DWMQY".Contains(text.Substring(text.Length - 1)) Then
            Return Shift(anchor, text.Substring(text.Length - 1), count)
        End If
        If text.Length = 4 Then Return New Date(CInt(text), If(isEnd, 12, 1), If(isEnd, 31, 1))
        Return Date.Parse(text, Globalization.CultureInfo.InvariantCulture)
    End Function

    ' Dates at the frequency from start to end, each valued by the last observation on or
    ' before it.
    Private Function TimeSeries(code As String, datatype As String, frequency As String, startText As String, endText As String) As XElement
        Dim series As XElement = FindSeries(code)
        If series Is Nothing Then Return SeriesError(code, InvalidCode & code)
        Dim observations = series.Elements("obs").Select(Function(o) New KeyValuePair(Of Date, String)(Date.Parse(o.@date, Globalization.CultureInfo.InvariantCulture), o.Value)).ToList()
        If observations.Count = 0 Then Return SeriesError(code, NoData)
        If frequency = "" Then frequency = series.@freq
        Dim endDate As Date = ResolveDate(endText, series, observations.First.Key, observations.Last.Key, observations.Last.Key, True)
        Dim startDate As Date = ResolveDate(startText, series, observations.First.Key, observations.Last.Key, endDate, False)
        If Not observations.Any(Function(o) o.Key >= startDate AndAlso o.Key <= endDate) Then Return SeriesError(code, NoData)

        Dim dates As New List(Of Date)
        Dim i As Integer = 0
        Dim periodDate As Date = startDate
        While periodDate <= endDate
            If frequency <> "D" OrElse (periodDate.DayOfWeek <> DayOfWeek.Saturday AndAlso periodDate.DayOfWeek <> DayOfWeek.Sunday) Then dates.Add(periodDate)
            i += 1
            periodDate = Shift(startDate, frequency, i)
        End While

        ' The type follows the stored observations: numbers, dates, or text.
        Dim number As Double, day As Date
        Dim type As String = "ObjectArray", element As String = "string"
        If observations.All(Function(o) Double.TryParse(o.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number)) Then
            type = "DoubleArray" : element = "double"
        ElseIf observations.All(Function(o) Date.TryParse(o.Value, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, day)) Then
            type = "DateTimeArray" : element = "dateTime"
        End If
        Dim values = From d In dates
                     Let before = observations.Where(Function(o) o.Key <= d)
                     Select New XElement(GetXmlNamespace() + element, If(before.Any, before.Last.Value, If(type = "DoubleArray", "NaN", "")))

        Return <DSGetDataResponse>
                   <DataResponse>
                       <AdditionalResponses>
                           <DSStringObjectKVPair><Key>Frequency</Key><Value><%= frequency %></Value></DSStringObjectKVPair>
                       </AdditionalResponses>
                       <DataTypeNames>
                           <DSStringKVPair><Key><%= datatype %></Key><Value><%= series.@values %></Value></DSStringKVPair>
                       </DataTypeNames>
                       <DataTypeValues>
                           <DSDataTypeResponseValue>
                               <DataType><%= datatype %></DataType>
                               <SymbolValues><%= SymbolValue(code, FindField(series, "DS.CURR")?.Value, type, values) %></SymbolValues>
                           </DSDataTypeResponseValue>
                       </DataTypeValues>
                       <Dates><%= From d In dates Select <dateTime><%= d.ToString("yyyy-MM-ddT00:00:00") %></dateTime> %></Dates>
                       <SymbolNames>
                           <DSStringKVPair><Key><%= code %></Key><Value><%= FindField(series, "NAME")?.Value %></Value></DSStringKVPair>
                       </SymbolNames>
                   </DataResponse>
               </DSGetDataResponse>
    End Function

    ' The series picker: every series with a box to tick, those of navCategory first. OK
    ' navigates to the return address with the selection in the fragment; constituent lists
    ' (category 1) are not allowed and are handed back as disallowed items.
    Private Function PickerPage(token As String, returnUrl As String, navCategory As String) As String
        If Not tokens.Contains(token) Then Return "<html><body>Invalid token</body></html>"
        Dim rows As New Text.StringBuilder
        For Each series As XElement In data.Elements("series").OrderBy(Function(s) If(s.@category = navCategory, 0, 1))
            rows.AppendFormat("<tr><td><input type=""checkbox"" name=""pick"" value=""{0}"" data-category=""{1}""></td><td>{0}</td><td>{2}</td></tr>",
                              Web.HttpUtility.HtmlEncode(series.@code), series.@category, Web.HttpUtility.HtmlEncode(FindField(series, "NAME")?.Value))
        Next
        Return "<html><head><title>Series Lookup</title><script>" &
               "function ok() {" &
               " var codes = [], categories = [], lists = [], boxes = document.getElementsByName('pick');" &
               " for (var i = 0; i < boxes.length; i++) { if (boxes[i].checked) {" &
               "  var category = boxes[i].getAttribute('data-category');" &
               "  if (category == '1') { lists.push(boxes[i].value); } else { codes.push(boxes[i].value); categories.push(category); } } }" &
               " location.href = " & Web.HttpUtility.JavaScriptStringEncode(returnUrl, True) &
               " + '#?mnemonicList=' + encodeURIComponent(codes.join(',')) + '&categoryList=' + encodeURIComponent(categories.join(','))" &
               " + '&disallowedItems=' + encodeURIComponent(lists.join(','));" &
               "}</script></head><body><h1>Series Lookup</h1><table>" & rows.ToString() &
               "</table><button onclick=""ok()"">OK</button></body></html>"
    End Function
End Class
