Imports System.Reflection
Imports System.Runtime.InteropServices

Public Class DatabaseTests

    ''' <summary>
    ''' These are the ByRef outputs that every read in a test fills. xUnit builds a new instance for
    ''' each test, so they start as Nothing in each one, which CancelledLoginFailsTheReadWithoutData
    ''' relies on when it expects vals to still be Nothing.
    ''' </summary>
    Private attr As Object, vals As Object, ids As Object

    <Fact>
    Public Sub ReadObjectAnswersValuesDatesAndNineAttributes()
        ' Monthly steps from 2015-01-01 that stay on or before 2015-12-31 give 2015-01-01,
        ' 2015-02-01 … 2015-12-01, hence 12 values and a last id of 2015-12-01 rather than the
        ' requested end.
        OpenDatabase("DEMOUSER", "demo-pass").ReadObject("ECOCPI", "M 2015-01-01 2015-12-31", attr, vals, ids)
        Assert.Equal(12, vals.Length)
        Assert.Equal(Of Object)(103.0, vals(0))
        Assert.Equal(Of Object)(105.75, vals(11))
        Assert.Equal(Of Object)("2015-01-01", ids(0))
        Assert.Equal(Of Object)("2015-12-01", ids(11))
        ' The remarks end with an import time that differs on each run, so only the start and the
        ' end of the table are compared.
        Assert.StartsWith("Start_date=2015-01-01, end=2015-12-01, Freq=M, obs=12, display_name=ECOCPI, description=UTOPIA CONSUMER PRICES INDEX - INDEX, Last_update=, remarks=Data Imported from DatastreamEDX on: ", Table(attr))
        Assert.EndsWith(", type=series", Table(attr))
    End Sub

    <Fact>
    Public Sub FrequencyAndDateOverridesNarrowTheRequest()
        Dim database = OpenDatabase("DEMOUSER", "demo-pass")
        ' The Q and the 2016 after the tildes replace the request's frequency and start, while its
        ' end of 2017-12-31 stays, so quarters run from 2016-01-01 to 2017-10-01: 8 of them.
        database.ReadObject("ECOCPI~Q~2016", "M 2015-01-01 2017-12-31", attr, vals, ids)
        Assert.Equal({"2016-01-01", "2016-04-01", "2016-07-01", "2016-10-01", "2017-01-01", "2017-04-01", "2017-07-01", "2017-10-01"}, ids)
        Assert.StartsWith("Start_date=2016-01-01, end=2017-10-01, Freq=Q, obs=8, display_name=ECOCPI,", Table(attr))

        ' With ~: only the end is overridden: the 13 expected monthly values run from the
        ' request's 2015-01-01 through 2016-01-01.
        database.ReadObject("ECOCPI~:2016", "M 2015-01-01 2015-12-31", attr, vals, ids)
        Assert.Equal(13, vals.Length)
        Assert.Equal(Of Object)("2016-01-01", ids(12))

        ' Yearly steps over 2015-01-01 to 2017-12-31 give one date per year, so 3.
        database.ReadObject("ECOCPI~Y~2015", "M 2015-01-01 2017-12-31", attr, vals, ids)
        Assert.Equal({"2015-01-01", "2016-01-01", "2017-01-01"}, ids)
        Assert.Contains("Freq=Y, obs=3,", Table(attr))
    End Sub

    <Fact>
    Public Sub RangeWithoutDataGivesPlaceholdersAndUnknownCodeRaisesTheServiceMessage()
        Dim database = OpenDatabase("DEMOUSER", "demo-pass")
        ' ECOCPI has no observation in the first half of 1990, so the server answers NO DATA
        ' AVAILABLE with no dates; the read is still expected to give one #N/A for each of the 6
        ' monthly periods, leave ids as Nothing and carry the message in remarks.
        database.ReadObject("ECOCPI", "M 1990-01-01 1990-06-30", attr, vals, ids)
        Assert.Null(ids)
        Assert.Equal({"#N/A", "#N/A", "#N/A", "#N/A", "#N/A", "#N/A"}, vals)
        Assert.Contains("Start_date=1990-01-01, end=1990-06-30, Freq=M, obs=6,", Table(attr))
        Assert.Contains("remarks=DatastreamEDX import responded: NO DATA AVAILABLE", Table(attr))

        ' 1990-01-06 and 1990-01-07 fall on a Saturday and a Sunday, yet one placeholder is still
        ' expected, with the frequency shown as D5.
        database.ReadObject("ECOCPI", "D 1990-01-06 1990-01-07", attr, vals, ids)
        Assert.Equal({"#N/A"}, vals)
        Assert.Contains("Start_date=1990-01-06, end=1990-01-07, Freq=D5, obs=1,", Table(attr))

        ' A relative start over the same empty range also gets NO DATA AVAILABLE, but with a
        ' single placeholder.
        database.ReadObject("ECOCPI~-3M", "M 1990-01-01 1990-06-30", attr, vals, ids)
        Assert.Equal({"#N/A"}, vals)
        Assert.Contains("remarks=DatastreamEDX import responded: NO DATA AVAILABLE", Table(attr))

        ' The server's error value is its InvalidCode text with the code appended, ending in
        ' "ENTERED, NOSUCH", and the read must raise that text as a COMException.
        Dim failure = Assert.Throws(Of COMException)(Sub() database.ReadObject("NOSUCH", "M 2015-01-01 2015-12-31", attr, vals, ids))
        Assert.Contains("INVALID CODE OR EXPRESSION ENTERED, NOSUCH", failure.Message)

        ' From here on gSERVERADDRESS points at the port from DroppingPort, so a read of a known
        ' code must fail with the connection message.
        gSERVERADDRESS = "127.0.0.1:" & DroppingPort()
        failure = Assert.Throws(Of COMException)(Sub() database.ReadObject("ECOCPI", "M 2015-01-01 2015-12-31", attr, vals, ids))
        Assert.Contains("Unable to connect to Datastream.", failure.Message)
    End Sub

    <Fact>
    Public Sub TokenIsKeptInTheTokenFileAndReusedUntilUnderFourHoursRemain()
        Dim database = OpenDatabase("DEMOUSER", "demo-pass")
        ' The first read gets a token and writes it to TokenFile as token=<token>expiry=<time>;
        ' the second read, with that token far from expiry, must leave the file unchanged.
        database.ReadObject("EQACME", "D 2016-01-04 2016-01-08", attr, vals, ids)
        Dim stored As String = IO.File.ReadAllText(TokenFile)
        Assert.StartsWith("token=" & gToken & "expiry=", stored)
        database.ReadObject("EQACME", "D 2016-01-04 2016-01-08", attr, vals, ids)
        Assert.Equal(stored, IO.File.ReadAllText(TokenFile))

        ' An expiry only 3 hours ahead is under the four-hour margin, so the next read must fetch
        ' a new token and drop the old token= prefix; 2016-01-04 to 2016-01-08 runs Monday to
        ' Friday, giving 5 daily values.
        IO.File.WriteAllText(TokenFile, "token=" & gToken & "expiry=" & Date.Now.AddHours(3))
        database.ReadObject("EQACME", "D 2016-01-04 2016-01-08", attr, vals, ids)
        Assert.DoesNotContain(stored.Substring(0, stored.IndexOf("expiry")), IO.File.ReadAllText(TokenFile))
        Assert.Equal(5, vals.Length)
    End Sub

    <Fact>
    Public Sub RejectedPasswordBringsUpTheLoginFormAndTheReadGoesOn()
        Dim database = OpenDatabase("DEMOUSER", "wrong")
        Dim prefilledId As String = Nothing, openAfterWrongTry As Boolean
        ' The handler is set up before the read because the read is what brings up the login form.
        ' It checks that the form opens with the user from OpenDatabase, that a wrong password
        ' leaves the form open, and then it logs in with demo-pass.
        WhenShown(Of DSWSLogin)(Sub(login)
                                    prefilledId = login.txtDSID.Text
                                    login.txtDSPWD.Text = "still wrong"
                                    login.cmdLogin.PerformClick()
                                    openAfterWrongTry = login.Visible
                                    login.txtDSPWD.Text = "demo-pass"
                                    login.cmdLogin.PerformClick()
                                End Sub)
        database.ReadObject("EQACME", "D 2016-01-04 2016-01-08", attr, vals, ids)
        Assert.Equal("DEMOUSER", prefilledId)
        Assert.True(openAfterWrongTry)
        Assert.Equal(5, vals.Length)
        Assert.Equal("demo-pass", gPASS)
        Assert.StartsWith("token=" & gToken & "expiry=", IO.File.ReadAllText(TokenFile))
    End Sub

    <Fact>
    Public Sub CancelledLoginFailsTheReadWithoutData()
        Dim database = OpenDatabase("DEMOUSER", "wrong")
        ' Cancel closes the form without OK, so the form's FormClosing handler marks the login as
        ' cancelled, and the read must fail before any value or token file is written.
        WhenShown(Of DSWSLogin)(Sub(login) login.cmdCancel.PerformClick())
        Assert.Throws(Of COMException)(Sub() database.ReadObject("EQACME", "D 2016-01-04 2016-01-08", attr, vals, ids))
        Assert.Null(vals)
        Assert.False(IO.File.Exists(TokenFile))

        ' After a cancelled login, a read against the address built from DroppingPort still fails
        ' with the connection message.
        gSERVERADDRESS = "127.0.0.1:" & DroppingPort()
        Dim failure = Assert.Throws(Of COMException)(Sub() database.ReadObject("EQACME", "D 2016-01-04 2016-01-08", attr, vals, ids))
        Assert.Contains("Unable to connect to Datastream.", failure.Message)
    End Sub

    <Fact>
    Public Sub SearchHandsOnEachPickedSeriesWithItsAttributes()
        Dim database = OpenDatabase("DEMOUSER", "demo-pass")
        ' The page's OK button navigates to the return address with the selection in the fragment.
        Dim returnAddress As New Uri("http://127.0.0.1:" & Port & "/dswsclient/%22_blank%22#?mnemonicList=EQACME%2CULMYLIST%2CECOCPI%2CBDGOV25&categoryList=0%2C43%2C12%2C13&disallowedItems=LACMEIDX")
        ' OnNavigating is protected, so it is called through reflection to raise Navigating with
        ' the return address. The picker's handler then stores the fragment in gFragment, cancels
        ' the navigation and closes the form, just as the page's OK would.
        WhenShown(Of DatastreamSeriesPicker)(Sub(picker) GetType(WebBrowser).GetMethod("OnNavigating", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(picker.WebBrowser1, {New WebBrowserNavigatingEventArgs(returnAddress, "")}))
        Dim attrNames As String = ""
        database.SearchByBrowser(Nothing, attrNames)
        ' attrNames lists the seven attributes that each search row starts with; every row then
        ' ends with Start, End and Freq.
        Assert.Equal("Category,FullName,Start_Date,Latest_Update,Country,Currency,Periodicity", attrNames)

        Dim listed As New List(Of String)
        Dim objectId As String = ""
        While database.SearchNext(objectId, attr)
            listed.Add(objectId & ": " & Table(attr))
        End While
        ' Of the four mnemonics, ULMYLIST (category 43) gives no row, and the other three keep the
        ' order in which they were picked.
        Assert.Equal({"EQACME: Category=Equity, FullName=ACME INDUSTRIES, Start_Date=2016-01-04, Latest_Update=2016-03-28, Country=GERMANY, Currency=E, Periodicity=DAILY, Start=2016-01-04, End=2016-03-28, Freq=D5",
                      "ECOCPI: Category=Economic Series, FullName=UTOPIA CONSUMER PRICES INDEX, Start_Date=2014-01-01, Latest_Update=2018-01-15, Country=UTOPIA, Currency=, Periodicity=MONTHLY, Start=2014-01-01, End=2018-01-15, Freq=M",
                      "BDGOV25: Category=Bond, FullName=UTOPIA GOVERNMENT 2.5% 2025, Start_Date=2015-03-02, Latest_Update=2016-06-30, Country=UTOPIA, Currency=U$, Periodicity=DAILY, Start=2015-03-02, End=2016-06-30, Freq=D5"}, listed)
        ' LACMEIDX came back under disallowedItems, so it is expected in gretRejected and not
        ' among the rows.
        Assert.Equal({"LACMEIDX"}, gretRejected)
    End Sub

    <Fact>
    Public Sub ReadObjectAttributesFetchesUncachedCodesAndExtendsEconomics()
        Dim database = OpenDatabase("DEMOUSER", "demo-pass")
        database.ReadObjectAttributes("EQACME", "", attr)
        Assert.Equal("Category=Equity, FullName=ACME INDUSTRIES, Start_Date=2016-01-04, Latest_Update=2016-03-28, Country=GERMANY, Currency=E, Periodicity=DAILY, Start=2016-01-04, End=2016-03-28, Freq=D5", Table(attr))

        database.ReadObjectAttributes("BDGOV25", "", attr)
        Assert.StartsWith("Category=Bond, FullName=UTOPIA GOVERNMENT 2.5% 2025, Start_Date=2015-03-02, Latest_Update=2016-06-30,", Table(attr))

        ' An economic series gets eight more pairs after Freq, from Adjustment to Unit, that the
        ' equity and bond reads above do not have.
        database.ReadObjectAttributes("ECOCPI", "", attr)
        Assert.Equal("Category=Economic Series, FullName=UTOPIA CONSUMER PRICES INDEX, Start_Date=2014-01-01, Latest_Update=2018-01-15, Country=UTOPIA, Currency=, Periodicity=MONTHLY, Start=2014-01-01, End=2018-01-15, Freq=M, " &
                     "Adjustment=SA, Conversion=AVG, Source=UTOPIA STATISTICS OFFICE, Frequency=MONTHLY, Discontinued?=NO, Primary Classification=PRICES, Secondary Classification=CONSUMER PRICES, Unit=INDEX", Table(attr))

        ' EQOTHER has not been read in this test, so its attributes must be fetched from the
        ' server, which is now at the DroppingPort address.
        gSERVERADDRESS = "127.0.0.1:" & DroppingPort()
        Dim failure = Assert.Throws(Of COMException)(Sub() database.ReadObjectAttributes("EQOTHER", "", attr))
        Assert.Contains("Unable to connect to Datastream.", failure.Message)
    End Sub
End Class
