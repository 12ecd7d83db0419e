Imports System.Globalization
Imports System.Linq
Imports System.Runtime.InteropServices
Imports EViewsEdx
Imports System.Text.RegularExpressions

''' <summary>
''' Read-only EDX database backed by DSWS. The write, copy, delete, rename and attribute-setting
''' members are empty, and most state is held in module-level globals shared across calls.
''' </summary>
Public Class DatastreamEDXDatabase
    Implements EViewsEdx.IDatabase

    Private DBManager As DatastreamEDXDatabaseManager

    ''' <summary>
    ''' The credentials go into the globals gUID and gPASS, so each new database instance overwrites
    ''' those of any earlier one.
    ''' </summary>
    Public Sub New(ByRef mgr As DatastreamEDXDatabaseManager, ByVal defaultDb As String, ByVal username As String, ByVal password As String)
        ' finish setting db credentials and any other settings that would normally be set in the CREATE procedure
        ' create a ref to the database manager to use later
        DBManager = mgr
        'defaultdb would define the default filepath to look in, username and password should be included as attributes or databaseManager settings.
        gUID = username
        gPASS = password

    End Sub


    Public Sub BeginWrite(ByVal label As String) Implements EViewsEdx.IDatabase.BeginWrite


    End Sub

    Public Sub Close() Implements EViewsEdx.IDatabase.Close

        GC.Collect() 'garbage collect.

    End Sub


    Public Sub CopyObject(ByVal srcObjectId As String, ByRef destObjectId As String, Optional ByVal overwrite As Boolean = False) Implements EViewsEdx.IDatabase.CopyObject


    End Sub

    Public Sub DeleteObject(ByVal objectId As String) Implements EViewsEdx.IDatabase.DeleteObject


    End Sub

    Public Function DoCommand(ByVal commandId As String, ByVal args As Object) As Object Implements EViewsEdx.IDatabase.DoCommand

        Return Nothing

    End Function

    Public Sub EndWrite(ByVal reserved As Integer) Implements EViewsEdx.IDatabase.EndWrite

    End Sub

    ' Retrieves information about the attributes returned with each object
    Public Function GetAttributes() As Object Implements EViewsEdx.IDatabase.GetAttributes

        LogToFile("getattributes", "DEBUG TRACE:  Rountine Called but not coded")

        Return Nothing

    End Function

    ' Retrieves a list of the Database object commands that the Database supports
    Public Function GetCommandIds() As Object Implements EViewsEdx.IDatabase.GetCommandIds


        Return Nothing

    End Function

    ' Returns character delimited string containing attributes supported by the Database.
    Public Sub ListObjectAttributes(ByRef attributeList As String, ByVal delim As String, ByRef scanForCustom As Boolean) Implements EViewsEdx.IDatabase.ListObjectAttributes


        'here we add value to the delimited attribute list.  Should be kept short, hopefully only to include independent (compute intensive) attributes 
        LogToFile("listobjectAttributes", "DEBUG TRACE:  Rountine Called but not coded")

    End Sub

    ''' <summary>
    ''' Resolves objectId into a bare series code plus frequency and date overrides, fetches the
    ''' series, and fills vals (values), ids (dates) and attr (a 9x2 name/value table).
    ''' </summary>
    Public Sub ReadObject(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements EViewsEdx.IDatabase.ReadObject

        Dim doExpression As Boolean 'set to false if we are recognising datatypes (expression identifiers)
        Dim dateFormats As String() = {"yyyy-MM-dd", "yyyy-M-dd", "yyyy-MM-d", "yyyy-M-d", "yyyy"}
        Dim freqTypes As String() = {"D", "W", "M", "Q", "Y"}

        Dim sAcceptableElements As String = ""

        Dim proc As String = "readObject"
        LogToFile(proc, "Entry")
        LogToFile(proc, "INCOMING PARAMETERS: objectid: " & objectId & " destfreqinfo: " & destFreqInfo)

        ' Each test reassigns doExpression, so the first two only log. Only the tilde test, and
        ' the currency check below, decide whether the override parsing runs.
        doExpression = objectId Like "*[/*+-]*"
        If doExpression Then
            LogToFile(proc, "Objectid: " & objectId & " Possible Expression Detected - Maths operator")
        End If

        doExpression = objectId Like "*[()#]*"
        If doExpression Then
            LogToFile(proc, "Objectid: " & objectId & " Possible Expression Detected - function/datatype")
        End If


        'DWE format expressions (like datastreamEDX + ~ operator should be handled separately, as we do not want to invoke
        'this code/handling for these expressions. However, assume that the destination frequency may be overridden is .. so cannot just ignore the entire string.
        doExpression = objectId Like "*[~]*"
        If doExpression Then
            LogToFile(proc, "Objectid: " & objectId & " Possible DWE Format Expression Detected - Tilde")
        End If


        '==================================================================================================================================================================
        gErrorDetail = ""

        ' "~~" is turned into "^^" before splitting so a literal tilde in the code survives, and
        ' it is restored at the objectId rewrite below. Example: "AB~~C~M" becomes "AB^^C~M",
        ' which splits to {"AB^^C","M"}.
        Dim incomingExpression() As String = New String() {} 'if it is an expression it will be DSEDX~2~~DSEDX~5~~DSEDX~7~  (obviously DSEDX currently only suppors single fields of the format DSEDX~x~)
        '                                              the ~ denotes an override of the datastream arithmetic handling, where ~~ would be required to avoid
        '                                              splitting when the code/expression actually contained the ~ character, we have to handle this (~~ and ~)
        incomingExpression = If(objectId.Contains("~~"), Split(objectId.Replace("~~", "^^"), "~"), Split(objectId, "~"))

        ' Exactly two parts means a code with one suffix. A suffix matching the short
        ' currency-style pattern, such as "X~USD", turns off override parsing, so the suffix stays
        ' part of the request.
        If incomingExpression.Length = 2 Then
            If Trim(incomingExpression(1).ToUpper) = "BDATE" Then
                LogToFile(proc, "Incoming ObjectID evaluated as expression plus BDATE Override: " & objectId)
            ElseIf Regex.IsMatch(incomingExpression(1), "^[YMQ\£\%]{1}$|^[A-Za-z\$\£\%][[A-Za-z0\$\£\s][A-Za-z]{0,3}$") Then
                doExpression = False 'allow the -USD, -EUR, -VOW etc. not to bring back the expression calculation at the end of the codestring.
                LogToFile(proc, "Incoming ObjectID evaluated as expression plus currency conversion: " & objectId)
            End If
        End If

        '========================================================================================================================================================

        'set to defaults if destFreq = "" 
        If destFreqInfo = "" Then
            ' Used when no gInfoArray row matches objectId. A matching row supplies the first
            ' letter of column 6 plus columns 2 and 3, for example "M 1990-01-01 2020-06-30".
            sAcceptableElements = "D BDATE LATESTDATE"
            'we should read our ginfoarray to try and derive the defaults
            For i As Integer = 0 To UBound(gInfoArray)
                If gInfoArray(i, 0) = objectId Then
                    sAcceptableElements = Left(gInfoArray(i, 6).ToUpper, 1) & " " & gInfoArray(i, 2) & " " & gInfoArray(i, 3)
                    Exit For
                End If

            Next

            ' gTimeSeriesDataRange is always read as {frequency, start, end} from here on.
            gTimeSeriesDataRange = Split(sAcceptableElements, " ")
            LogToFile(proc, "Reverting to default time series date settings: " & sAcceptableElements)
        Else
            ' destFreqInfo must hold at least three space-separated tokens; fewer makes the next
            ' line index past the array.
            gTimeSeriesDataRange = Split(destFreqInfo, " ")
            gTimeSeriesDataRange(1) = TrimDateTime(gTimeSeriesDataRange(1))
            gTimeSeriesDataRange(2) = TrimDateTime(gTimeSeriesDataRange(2))
            LogToFile(proc, "Extracted incoming time series date settings: " & gTimeSeriesDataRange(0) & " " & gTimeSeriesDataRange(1) & " " & gTimeSeriesDataRange(2))
        End If

        If doExpression Then
            LogToFile(proc, "DWE format expression detected, parsing possible date and frequency overrides.")

            'we need to look for frequency, :end date and @start date parameters.
            Dim FreqParameter As String = ""
            Dim StartDateParameter As String = ""
            Dim EndDateParameter As String = ""
            Dim TestCode As Integer
            Dim TestDate As Date

            'check the primary fields if any have an expression string then check the array for dates and frequency parameters
            For Each s As String In incomingExpression
                s = s.Trim()

                ' A one-character part is taken as a frequency only if it is D, W, M, Q or Y; any
                ' other single character is dropped. Empty parts fall to the ignore branch, so the
                ' Chars(Length - 1) calls below never see an empty string.
                If s.Length = 1 Then
                    If freqTypes.Contains(s.ToUpper) Then
                        FreqParameter = s.ToUpper
                    End If
                ElseIf s.IndexOf("=") = 0 Or s.ToLower = "" Or s.ToLower = "rep" Or s.ToLower = "ohlcv" Or s.ToLower = "perf" Or s.ToLower = "perfli" Or s.ToLower = "xref" Or s.ToLower = "list" _
                    Or Mid(s.ToLower, 1, 2) = "aa" Or Mid(s.ToLower, 1, 3) = "na=" Then
                    LogToFile(proc, "Invalid DWE keyword/parameter detected, this criteria will be ignored: " & s)
                ElseIf s.Trim.ToUpper = "BDATE" Then
                    ' A bare BDATE part sets the start to the series base date.
                    StartDateParameter = "BDATE"
                Else
                    'this should be a date request, were it anything else then datastream itself would handle it further back, unless all codes are invalid then 'no data pulled back
                    If s.IndexOf(":") = 0 Then
                        'this must be an end date
                        If freqTypes.Contains(s.Chars(s.Length - 1).ToString.ToUpper) Then
                            ' A ":" part ending in a frequency letter is relative and is kept
                            ' verbatim without the colon, e.g. ":-1M" gives "-1M".
                            EndDateParameter = Mid(s, 2, s.Length - 1)
                        Else
                            'parse the incoming date
                            If s.Contains("-") Then
                                ' Convert.ToDateTime parses with the current culture and throws
                                ' FormatException out of ReadObject on unparsable text. Example:
                                ' ":2020-3-5" gives "2020-03-05".
                                Dim dteEndDate = Convert.ToDateTime(Mid(s, 2))
                                EndDateParameter = dteEndDate.ToString("yyyy-MM-dd") 'end with no time so this remains unchanged.
                            Else
                                ' A four-character value is a year, so ":2020" gives "2020-01-01".
                                ' Anything else passes through unchanged.
                                EndDateParameter = IIf(Mid(s, 2).Length = 4, Mid(s, 2) & "-01-01", Mid(s, 2))
                            End If


                        End If
                    ElseIf s.IndexOf("@") = 0 Then
                        'this must be a start date flag
                        If freqTypes.Contains(s.Chars(s.Length - 1).ToString.ToUpper) Then
                            ' An "@" part names a single date, so the end is forced to the same
                            ' value after this branch. A ":" part appearing after it in the
                            ' expression still replaces that end.
                            StartDateParameter = Mid(s, 2, s.Length - 1)
                        Else
                            'parse the incoming date
                            If s.Contains("-") Then
                                Dim dteStartDate = Convert.ToDateTime(Mid(s, 2))
                                StartDateParameter = dteStartDate.ToString("yyyy-MM-dd") 'end with no time so this remains unchanged.
                            Else
                                StartDateParameter = IIf(Mid(s, 2).Length = 4, Mid(s, 2) & "-01-01", Mid(s, 2))
                            End If


                        End If
                        'this can only be a single day - the start is also the end .. so just set both to the same value.
                        EndDateParameter = StartDateParameter
                    Else 'should be a relative start date or a Start Date
                        ' A number followed by a frequency letter is a relative start, e.g. "-5Y"
                        ' keeps "-5Y" because "-5" parses as an integer. Parts that fail the parse
                        ' are ignored.
                        If freqTypes.Contains(s.Chars(s.Length - 1).ToString.ToUpper) Then
                            'a number followed by a frequency character is a relative start date, anything else is part of the datatype string
                            If Integer.TryParse(Mid(s, 1, s.Length - 1), TestCode) Then
                                StartDateParameter = s
                            End If


                        ElseIf DateTime.TryParseExact(s, dateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, TestDate) Then
                            'we have successfully found a date.
                            If s.Contains("-") Then
                                ' TryParseExact with invariant formats only gates the branch. The
                                ' value is then parsed again with the current culture.
                                Dim dteStartDate = Convert.ToDateTime(s)
                                StartDateParameter = dteStartDate.ToString("yyyy-MM-dd") 'end with no time so this remains unchanged.
                            Else
                                ' A format-matched value without "-" is a year such as "2019",
                                ' giving "2019-01-01". Otherwise the start is left empty, and the
                                ' stored default is kept.
                                StartDateParameter = IIf(s.Length = 4, s & "-01-01", "")
                            End If


                        End If
                    End If
                End If
            Next

            ' When the first part is empty, for example an objectId beginning with "~", the whole
            ' objectId is kept.
            objectId = IIf(incomingExpression(0) <> "", incomingExpression(0).Replace("^^", "~"), objectId) 'set to the primarystring
            LogToFile(proc, "Overwriting incoming objectID string with DWE expression: " & objectId)

            'overwrite the time series date settings with the information from the expression, as this may need to be overridden.
            sAcceptableElements = IIf(FreqParameter <> "", FreqParameter, gTimeSeriesDataRange(0)) & " " & IIf(StartDateParameter <> "", StartDateParameter, gTimeSeriesDataRange(1)) & " " & IIf(EndDateParameter <> "", EndDateParameter, gTimeSeriesDataRange(2))
            ' Each missing override falls back to the value already in gTimeSeriesDataRange.
            ' Example: overrides "M" and "-2Y" over "D 2000-01-01 2020-12-31" give "M -2Y
            ' 2020-12-31".
            gTimeSeriesDataRange = Split(sAcceptableElements, " ")
            LogToFile(proc, "Applying incoming DWE override time series date settings: " & sAcceptableElements)
        End If


        gStaticSeries = objectId 'fix up the expression discovered stuff
        ' Holds the frequency as requested, before the DSWS mapping, for the log line comparing
        ' requested and returned frequency.
        Dim sOriginalFrequency As String = gTimeSeriesDataRange(0)

        ' Only first letters A, D, W, M, Q and Y are recognised; A becomes Y. Any other first
        ' letter leaves the frequency empty.
        Select Case Left(gTimeSeriesDataRange(0), 1)
            Case "A" 'convert to Year, for DSWS
                gTimeSeriesDataRange(0) = "Y"
            Case "D", "W", "M", "Q", "Y"
                gTimeSeriesDataRange(0) = Left(gTimeSeriesDataRange(0), 1)
            Case Else
                gTimeSeriesDataRange(0) = ""
        End Select

        gTimeSeriesReturnFrequency = gTimeSeriesDataRange(0)




        LogToFile(proc, "Get time series.. ")

        'clear or initialize the arrays.
        vals = Nothing
        attr = Nothing
        ids = Nothing


        ' gTimeSeriesInfoArray and gErrorDetail are read after this call. A failure is surfaced to
        ' the host as a COMException carrying gErrorDetail.
        If Not GetDSWSTimeSeriesData() Then
            LogToFile(proc, "Time series data request failed.  Exiting procedure")
            Throw New COMException(vbCr & vbCr & "Error retrieving data from DatastreamEDX:" & vbCr & gErrorDetail, -2147219387)
        End If

        LogToFile(proc, "set up attributes, dates and values.. ")

        ' With UBound 10 this holds 10 values, rows 0 to 9, and row 10 is never read.
        ReDim vals(UBound(gTimeSeriesInfoArray, 1) - 1)

        If gTimeSeriesInfoArray(0, 0).ToLower <> gNODATA.ToLower Then
            ReDim ids(UBound(gTimeSeriesInfoArray, 1) - 1)
        Else
            'leave the ids array as nothing (null) and then eviews will know that there is no data returned - this may be 
            'important as if we return an array of byte(0) then it means something else.
        End If


        ' one less than upper bound - avoids header line being read as data
        For r As Long = 0 To UBound(gTimeSeriesInfoArray, 1) - 1
            vals(r) = gTimeSeriesInfoArray(r, 1)
            If Not IsNothing(ids) Then
                ids(r) = gTimeSeriesInfoArray(r, 0)
            End If
        Next


        LogToFile(proc, "Number of values returned: " & vals.length)
        LogToFile(proc, IIf(gDEBUGNODATA, "[DATA RESPONSE SUPRESSED BY DEBUGNODATA]", "Value string: ||" & Join(vals, "|") & "||"))
        If Not IsNothing(ids) Then
            LogToFile(proc, "Number of dates returned: " & ids.length)
            LogToFile(proc, IIf(gDEBUGNODATA, "[DATA RESPONSE SUPRESSED BY DEBUGNODATA]", "Date string: ||" & Join(ids, "|") & "||"))
        Else
            LogToFile(proc, "Date string not returned:  No Data for the specified dates ")
        End If

        ' Column 0 holds the attribute name and column 1 its value.
        Dim attrs(8, 1) As Object 'always 9 elements.. if there is no data then they will be blank.. 
        attrs(0, 0) = "Start_date"
        ' When no data came back, the requested start and end are reported instead of returned
        ' dates.
        attrs(0, 1) = IIf(gTimeSeriesInfoArray(0, 0) = gNODATA, gTimeSeriesDataRange(1), gTimeSeriesInfoArray(0, 0))
        attrs(1, 0) = "end"
        ' The last data row is UBound - 1, matching the loop that fills vals.
        attrs(1, 1) = IIf(gTimeSeriesInfoArray(0, 0) = gNODATA, gTimeSeriesDataRange(2), gTimeSeriesInfoArray(UBound(gTimeSeriesInfoArray, 1) - 1, 0))
        attrs(2, 0) = "Freq"
        ' A daily frequency is reported to the host as "D5". Other frequencies are passed
        ' upper-cased.
        attrs(2, 1) = IIf(gTimeSeriesReturnFrequency.ToUpper = "D", "D5", gTimeSeriesReturnFrequency.ToUpper)
        LogToFile(proc, "Preview Error Issue: Frequency requested= " & sOriginalFrequency & " Frequency Returned=" & attrs(2, 1).ToString)

        attrs(3, 0) = "obs"
        attrs(3, 1) = vals.length

        attrs(4, 0) = "display_name"
        attrs(4, 1) = objectId
        attrs(5, 0) = "description"
        attrs(5, 1) = gTimeSeriesDescription
        attrs(6, 0) = "Last_update"
        attrs(6, 1) = ""
        ' objectId is the stripped code at this point, so a code with overrides still matches its
        ' bare gInfoArray row. A matching row supplies the description and last update.
        For i As Integer = 0 To UBound(gInfoArray)
            If gInfoArray(i, 0) = objectId Then
                attrs(5, 1) = gInfoArray(i, 1)
                attrs(6, 1) = gInfoArray(i, 3)
                Exit For
            End If
        Next

        attrs(7, 0) = "remarks"
        If gTimeSeriesInfoArray(0, 0).ToLower = gNODATA.ToLower Then
            attrs(7, 1) = "DatastreamEDX import responded: NO DATA AVAILABLE"
        Else
            ' These two were set equal before the data request, so the base-frequency remark
            ' appears only if the request changed one of them.
            If gTimeSeriesReturnFrequency.ToUpper = gTimeSeriesDataRange(0).ToUpper Then
                attrs(7, 1) = "Data Imported from DatastreamEDX on: " & Now.ToLongDateString & " at " & Now.ToShortTimeString
            Else
                attrs(7, 1) = "Data Imported at base frequency " & gTimeSeriesReturnFrequency.ToUpper & " from DatastreamEDX on: " & Now.ToLongDateString & " at " & Now.ToShortTimeString
            End If
        End If

        attrs(8, 0) = "type"
        attrs(8, 1) = IIf(gReturnDataAsAlpha, "alpha", "series")

        attr = attrs

        LogToFile(proc, "Exit")

    End Sub

    ' Retrieves the attributes for a single object
    Public Sub ReadObjectAttributes(ByVal objectId As String, ByVal destFreqInfo As String, ByRef attr As Object) Implements EViewsEdx.IDatabase.ReadObjectAttributes
        Dim proc As String = "ReadObjectAttributes"

        LogToFile(proc, "Entry")

        Dim codeIndex As Integer
        ' Runs at most twice when the static data call leaves gretCodes as set here. On a miss,
        ' objectId is appended to gretCodes, so the next pass finds it.
        Do
            For codeIndex = 0 To UBound(gretCodes)
                If objectId = gretCodes(codeIndex) Then
                    LogToFile(proc, "Building attributes for " & objectId)
                    attr = BuildAttributeArray(codeIndex)
                    Exit For
                End If
            Next

            ' After Exit For, codeIndex stays at the match. After a full pass it is UBound + 1,
            ' which marks "not found".
            If codeIndex <= UBound(gretCodes) Then
                Exit Do
            End If

            'the series is not cached, so add it to the list and re-extract the basic data
            LogToFile(proc, "Cannot build attributes for " & objectId & " (NOT CACHED). Re-extract basic data")
            gStaticDatatypes = gBASICDATATYPES
            gStaticSeries = Join(gretCodes, ",") & "," & objectId
            gretCodes = Split(gStaticSeries, ",")
            ' Adds an empty category so gretCategories stays index-aligned with gretCodes.
            gretCategories = (Join(gretCategories, ",") & ",").Split(","c)
            gExtendedOutput = False
            LogToFile(proc, "Re-extracting basic data for series: " & gStaticSeries)
            GetDSWSStaticData()
            LogToFile(proc, "Retry building attribues for " & objectId)
        Loop


        'LINQ Example to find a key and value from a dictionary object:
        'retrieves the first element of the list of all dictionary elements containing "economics" in the key and we are interested in the key value when
        'matching this so "key.tolower" - the value in the kvp is the id ordinal from the gresult array returned by DSWS from GetStatic.

        If InStr(gSeriesCategory.Select(Function(kvp) kvp).Where(Function(fsel) fsel.Value = gretCategories(codeIndex)).First.Key.ToLower, "economics") > 0 Then
            'we will need to add or replace fields in the attrs array from
            'EADJ - Seasonally adj, ECONV - Economic conventions ESCRE - Economic Source, ESFREQ - Economic return frequency.
            'plus the two additional fields to the standard object : DISC - Disclaimer/ Comment/Observations/Footnotes etc. - source references,
            'EPCLS Economic Primary classification and ESCLS Economic Seconadry Classification
            'plus the units field - ESUNT Economic Units for Dside/avrgday etc.

            'if the primary category code is economics then resend the Extraction request for objectid only for the extended attributes
            gStaticDatatypes = "EADJ;ECONV;ESRCE;ESFREQ;DISC;EPCLS;ESCLS;ESUNT"
            ' Reached only when the category key paired with this code's category contains
            ' "economics". First throws if gSeriesCategory has no entry with that value.
            gStaticSeries = objectId
            gExtendedOutput = True
            gExtendedElement = 0

            LogToFile(proc, "Extracting extended attributes for " & objectId)

            GetDSWSStaticData()

            If gExtendedArray.Length > 0 Then
                LogToFile(proc, "Merging extended attributes for " & objectId)

                ' Array.Copy treats both 2-D arrays as flat row-major sequences, so name/value
                ' pairs stay paired. Example: 10x2 attr and 8x2 extension give an 18x2 array,
                ' with attr in rows 0 to 9 and the extension in rows 10 to 17.
                Dim tmpStrArr(attr.GetLength(0) + gExtendedArray.GetLength(0) - 1, 1) As String
                Array.Copy(attr, tmpStrArr, attr.Length)
                Array.Copy(gExtendedArray, 0, tmpStrArr, attr.Length, gExtendedArray.Length)
                attr = tmpStrArr

            End If

        End If

        LogToFile(proc, "Exit")

    End Sub

    ' Reads multiple objects and metadata
    Public Sub ReadObjects(ByVal objectIds As Object, ByVal destFreqInfo As Object, ByRef attr As Object, ByRef vals As Object, ByRef ids As Object) Implements EViewsEdx.IDatabase.ReadObjects
        LogToFile("ReadObjects", "DEBUG TRACE: " & "objectIDs: " & objectIds.ToString & " ... " & destFreqInfo & " ... " & attr)


    End Sub

    Public Sub RenameObject(ByVal srcObjectId As String, ByVal destObjectId As String) Implements EViewsEdx.IDatabase.RenameObject

    End Sub

    Public Sub SearchAbort() Implements EViewsEdx.IDatabase.SearchAbort

    End Sub


    Public Sub SearchByAttributes(ByVal searchExpression As String, ByVal attrNames As String) Implements EViewsEdx.IDatabase.SearchByAttributes
        LogToFile("SearchByAttributes", "DEBUG TRACE: " & searchExpression & " ... " & attrNames)


    End Sub

    ' Creates a query that includes html and java script to present the source selection screen.
    Public Function SearchByBrowser(ByVal browserArgs As Object, ByRef attrNames As String) As Object Implements EViewsEdx.IDatabase.SearchByBrowser

        Dim proc As String = "Search By Browser"
        LogToFile(proc, "Entry")

        'As part of the reset for the code string on a seires, we need to add this code to the DEX database to clear down the gIndex and gUpper variables
        'to zero status - there is an issue with our return code about the gIndex where if the group is not selected from the series picker, but someone pressses cancel and then OK
        'button - the prior array is returned and the gIndex is continued, but not pointing at anything because the series name code is not returned since this triggers the list off.

        ' no code returns with a nothing so if the series set is unchanged the index is not reset, but we try and continue with a non existent parameter.

        gUpper = -1 'no values in the array to address unless they select a list, we want
        gIndex = -1 'we must reset this when we have finished the show parameter set.

        attrNames = ""
        If ObtainLoginToken() <> "FAIL" Then
            Dim source() As String = New String() {}

            ' Snapshot of the codes before the picker runs. Static data is fetched again only when
            ' the picked list differs from it.
            If gretCodes.Length > 0 Then
                Array.Resize(source, gretCodes.Length)
                Array.Copy(gretCodes, source, gretCodes.Length)       'make a copy of the array of the current series - so we can reset the index following the return from the series picker. 
            End If

            LogToFile(proc, "Show Series Picker....")

            'moved from the cancel button click event .. so as to ensure we pick up all of this code when we call from the search by browser only.
            'showing the period parameter picker with cancel, then the series picker results in this code being invoked from the database side.
            showBlockingSeriesPicker() 'show this blocking.

            LogToFile(proc, "Extract Codes...")

            ExtractCodes()

            If gretCodes.Length > 0 Then
                LogToFile(proc, "Series codes detected - check for changes...")

                If Not CompareStringArrays(gretCodes, source) Then
                    'if the code is different, and there are returned codes then re-extract the basic data.
                    'only reset the array and re-get the data in the case where there is a code change.
                    LogToFile(proc, "New series returned so re-extract basic data")
                    gStaticDatatypes = gBASICDATATYPES
                    gStaticSeries = Join(gretCodes, ",")
                    gExtendedOutput = False
                    GetDSWSStaticData()
                End If

                LogToFile(proc, "Basic data attributes extracted")

                'add the code to enable next page etc.. when using suggest / ID search form.
                gUpper = UBound(gretCodes)
                gIndex = 0
                ' Column names shown for each entry the host lists from SearchNext.
                attrNames = "Category,FullName,Start_Date,Latest_Update,Country,Currency,Periodicity"
            Else
                LogToFile(proc, "No series returned. Nothing further to do.")
            End If
        Else
            LogToFile(proc, "Token check failure.")
        End If


        LogToFile(proc, "Exit")
        Return Nothing 'don't send any html result this time

    End Function

    Public Function SearchNext(ByRef objectId As String, ByRef attr As Object) As Boolean Implements EViewsEdx.IDatabase.SearchNext

        Dim proc As String = "SearchNext"
        LogToFile(proc, "Entry")
        'if there is no token then we should return false here
        If ObtainLoginToken() = "FAIL" Then
            Return False
        End If

        ' This would be code to read the first object and attributes in the series list  

        If gretCodes.Length <= 0 Then
            LogToFile(proc, "Exit - No returned Codes - Returning null entry")
            Return False
        End If

        While gIndex <= gUpper
            ' Entries with category 43 are skipped, with an alert for each one, and the loop moves
            ' to the next code.
            If gretCategories(gIndex) = 43 Then
                gIndex += 1
                alertUser("User and Portfolio Lists are not valid in this context.")
                LogToFile(proc, "Filtered out List Code")
            Else
                objectId = gretCodes(gIndex)
                LogToFile(proc, "Building attributes for series: " & objectId)
                attr = BuildAttributeArray(gIndex)
                LogToFile(proc, "Exit - Returning entry")
                ' Advanced after building so the next call resumes at the following code.
                gIndex += 1
                Return True
            End If
        End While

        ' objectId is cleared so a False return never carries the last code.
        objectId = "" 'added to enable returning of NOTHING End while and return false in a single routine.
        ' Rejected codes containing "list" get one alert once the walk ends.
        If InStr(Join(gretRejected, ",").ToLower, "list") > 0 Then
            alertUser("Constituent Lists are not valid in this context.")
        End If
        LogToFile(proc, "Exit - Returning null entry")

        Return False
    End Function

    Public Sub SetAttributes(ByVal attr As Object) Implements EViewsEdx.IDatabase.SetAttributes


    End Sub

    Public Sub WriteObject(ByRef objectId As String, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As WriteType) Implements EViewsEdx.IDatabase.WriteObject


    End Sub

    ' Used to write multiple objects and metadata
    Public Sub WriteObjects(ByRef errors As Object, ByRef objectIds As Object, ByVal attr As Object, ByVal vals As Object, ByVal ids As Object, ByVal overwriteMode As WriteType) Implements EViewsEdx.IDatabase.WriteObjects


    End Sub
End Class
