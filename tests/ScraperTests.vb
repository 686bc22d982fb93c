' Drives EbayScrapper against the eBay stand-in. The tests share the module's state, so all stand in one
' class and run one at a time; each starts from a clean state.
Public Class ScraperTests
    Private Const Done As String = "All Keywords Process Completed SuccessFully."
    ''' <summary>
    ''' Each test instance gets its own temporary folder, because the test framework builds a new
    ''' instance for every test; so each test starts with no CSV file (the demo-limit test checks
    ''' this) and its first write adds the header.
    ''' </summary>
    Private ReadOnly Csv As String = Path.Combine(Path.GetTempPath(), "scraper-" & Guid.NewGuid().ToString("N"), "out.csv")

    ' Starts the eBay stand-in on a free port and sends every request through it.
    Shared Sub New()
        ' Binding to port 0 makes the OS choose a free port; the probe is stopped again so that
        ' the stub site can listen on that port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        EbayStub.EbaySite.Start(port)
        ' Every HttpWebRequest now goes through the stub, which picks its answer by the requested
        ' host; this is why the tests can use cgi.ebay.com URLs.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port)
    End Sub

    Public Sub New()
        Directory.CreateDirectory(Path.GetDirectoryName(Csv))
        _strOutPutpath = Csv
        strSourcePath = Path.Combine(Path.GetDirectoryName(Csv), "pages")
        arrCompleteKeyword.Clear()
        _arrUrlParamValue.Clear()
        CurrentRecordQueue.Clear()
        _selectedIndex = 0
        _intRecordCount = 0
        isStopped = False
        strStatusProcessUrl = ""
        ' The progress files sit in the shared base directory, so they are emptied here; otherwise
        ' a "btnresume" run would pick up where an earlier test left off.
        setStatus("")
        setStatus_page("")
    End Sub

    Private Sub Run(ByVal button As String, ByVal ParamArray keywords() As String)
        arrTotalProcessedKeyword.Clear()
        arrTotalProcessedKeyword.AddRange(keywords)
        strProcessbutttontext = button
        Call New EbayScrapper().mainScraping()
    End Sub

    Private Function Titles() As String()
        ' Records are "~"-separated and field 1 is the title, so a record "x~Desk lamp LED~..."
        ' gives "Desk lamp LED".
        Return CurrentRecordQueue.Cast(Of String)().Select(Function(r) r.Split("~"c)(1)).ToArray()
    End Function

    <Fact>
    Public Sub StartScrapesEveryPageOfEachKeyword()
        Run("btnstartkeyword", "wheel", "100005")
        ' The stub shows 3 items a page, so the six "wheel" items span (6+3-1)\3 = 2 pages. The
        ' keyword "100005" is an item number and returns one item page, which gives the seventh
        ' title.
        Assert.Equal({"Alloy wheel 17 inch", "Wheel cover, chrome, set of 4", "Steering wheel leather", "Spare wheel bracket",
                      "Bike wheel light", "Wheel print t-shirt", "Desk lamp LED"}, Titles())
        ' Splitting on the quote-comma-quote sequence keeps "Wheel cover, chrome, set of 4" whole;
        ' this works only while no field holds a quote.
        Dim rows = File.ReadAllLines(Csv).Skip(1).Select(Function(l) l.Trim(""""c).Split({""","""}, StringSplitOptions.None)).ToArray()
        Assert.All(rows, Sub(r) Assert.Equal(9, r.Length))
        Assert.Equal(Titles(), rows.Select(Function(r) r(2)).ToArray())
        Assert.Equal(New Object() {"wheel", "100005"}, arrCompleteKeyword.ToArray())
        Assert.Equal(Done, strStatusProcessUrl)
    End Sub

    <Fact>
    Public Sub CategoryRunKeepsToThatCategory()
        _selectedCategory = "Motors"
        _arrUrlParamValue.AddRange({"", "6000"})
        _selectedIndex = 1
        Run("btnstartkeyword", "wheel")
        Assert.Equal({"Alloy wheel 17 inch", "Wheel cover, chrome, set of 4", "Steering wheel leather", "Spare wheel bracket"}, Titles())
    End Sub

    <Fact>
    Public Sub ResumeGoesOnFromTheSavedPageAndItem()
        setStatus("0,2")
        setStatus_page("1")
        Run("btnresume", "wheel")
        ' From this saved progress, the run is expected to yield only the last two items of page
        ' 2, after "Spare wheel bracket".
        Assert.Equal({"Bike wheel light", "Wheel print t-shirt"}, Titles())
    End Sub

    ' 40 keywords of 6 items each; the stop comes after the fifth record, and a resume redoes at most the
    ' four items of the keyword it stopped in, where a fresh start would redo them all.
    <Fact>
    Public Sub StopSavesProgressAndResumeFinishes()
        Dim keywords As String() = Enumerable.Repeat("wheel", 40).ToArray()
        Dim worker As New Thread(Sub() Run("btnstartkeyword", keywords))
        worker.Start()
        ' This waits up to 60 seconds for the fifth record. The stop then arrives while the worker
        ' thread is still running.
        Assert.True(SpinWait.SpinUntil(Function() CurrentRecordQueue.Count >= 5, 60000))
        isStopped = True
        worker.Join()
        ' A stopped run is expected to leave the completion text unset; the constructor emptied
        ' it.
        Assert.Equal("", strStatusProcessUrl)
        Assert.Matches("^[0-9]+,[0-9]+$", getStatus())
        Run("btnresume", keywords)
        Assert.Equal(Done, strStatusProcessUrl)
        ' 40 keywords × 6 items = 240; the extra 4 allow for items of the interrupted keyword that
        ' are scraped again.
        Assert.InRange(CurrentRecordQueue.Count, 240, 244)
    End Sub

    ' A stop as page 2 is asked for, and one right after the single-page keyword "100005" (as the next keyword,
    ' which has no result, is searched): the resume still brings every item.
    <Fact>
    Public Sub ResumeAfterAStopBetweenPagesOrKeywordsLosesNothing()
        Dim standIn As IWebProxy = WebRequest.DefaultWebProxy
        ' Each case gives the URL text that triggers the stop, the keywords, and how many distinct
        ' titles both runs together must produce: 6 wheel items, plus the lamp for "100005".
        For Each stopCase In {("_pgn=2", {"wheel"}, 6), ("_nkw=nothing", {"100005", "nothing matches", "wheel"}, 7)}
            CurrentRecordQueue.Clear()
            WebRequest.DefaultWebProxy = New StopOnRequest(standIn, stopCase.Item1)
            Try
                Run("btnstartkeyword", stopCase.Item2)
            Finally
                ' The normal proxy is restored even if the run throws, so later cases and tests
                ' don't keep stopping.
                WebRequest.DefaultWebProxy = standIn
            End Try
            Assert.True(isStopped)
            Run("btnresume", stopCase.Item2)
            ' The queue is not cleared between the stopped run and the resume. Distinct titles are
            ' counted because the resume may scrape some items a second time.
            Assert.Equal(stopCase.Item3, Titles().Distinct().Count())
        Next
    End Sub

    ' Passes requests to the stand-in and stops the run when a URL holding the given text is asked for.
    Private Class StopOnRequest
        Implements IWebProxy
        Private ReadOnly standIn As IWebProxy
        Private ReadOnly urlPart As String

        Public Sub New(ByVal standIn As IWebProxy, ByVal urlPart As String)
            Me.standIn = standIn
            Me.urlPart = urlPart
        End Sub

        Public Property Credentials As ICredentials Implements IWebProxy.Credentials

        Public Function GetProxy(ByVal destination As Uri) As Uri Implements IWebProxy.GetProxy
            ' The flag is raised as the request is made, yet the request is still sent on, so the
            ' stop takes effect only when the scraper next checks the flag.
            If destination.ToString().Contains(urlPart) Then isStopped = True
            Return standIn.GetProxy(destination)
        End Function

        Public Function IsBypassed(ByVal host As Uri) As Boolean Implements IWebProxy.IsBypassed
            Return False
        End Function
    End Class

    <Fact>
    Public Sub KeywordWithNoResultIsSkippedAndUnfetchablePageGivesNoRecord()
        Run("btnstartkeyword", "nothing matches", "lamp")
        Assert.Equal({"Desk lamp LED"}, Titles())
        ' A keyword with no results is still expected to count as completed, in order.
        Assert.Equal(New Object() {"nothing matches", "lamp"}, arrCompleteKeyword.ToArray())
        ' A proxy that takes the request and never answers: the fetch times out (after 100 s).
        Dim silent As New Sockets.TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Dim standIn As IWebProxy = WebRequest.DefaultWebProxy
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port)
        Try
            ' HttpWebRequest's default 100-second timeout expires here, and the fetch returns
            ' "ERROR: " text. The queue must still hold only the lamp record from the run above.
            Call New EbayScrapper().processondetailpage("http://cgi.ebay.com/ws/eBayISAPI.dll?ViewItem&item=100001")
        Finally
            WebRequest.DefaultWebProxy = standIn
            silent.Stop()
        End Try
        Assert.Single(CurrentRecordQueue)
    End Sub

    <Fact>
    Public Sub ItemPageFollowsFieldSettingsAndSavesThePageWhenDebugging()
        SettingsTransfer.ModelNoScrapeorNot = "No"
        SettingsTransfer.SellerScrapeorNot = "No"
        SettingsTransfer.SelPriceOrNot = "No"
        SettingsTransfer.DebugEnableOrNot = "Yes"
        ' The settings are shared statics, so the Finally block restores them for the other tests.
        Try
            Call New EbayScrapper().processondetailpage("http://cgi.ebay.com/ws/eBayISAPI.dll?ViewItem&item=100002")
        Finally
            SettingsTransfer.ModelNoScrapeorNot = "Yes"
            SettingsTransfer.SellerScrapeorNot = "Yes"
            SettingsTransfer.SelPriceOrNot = "Yes"
            SettingsTransfer.DebugEnableOrNot = "No"
        End Try
        Dim fields As String() = CurrentRecordQueue.Dequeue().ToString().Split("~"c)
        ' With model number, seller and price set to "No", fields 0, 3 and 4 are expected empty,
        ' while the title and description remain.
        Assert.Equal({"", "Wheel cover, chrome, set of 4", "", ""}, {fields(0), fields(1), fields(3), fields(4)})
        Assert.NotEqual("", fields(2))
        Assert.Contains("Wheel cover", File.ReadAllText(Path.Combine(strSourcePath, "100002.html")))
    End Sub

    <Fact>
    Public Sub DemoLimitStopsTheRunBeforeTheNextRecord()
        ' With the counter preset to 500, the run is expected to stop before its first record,
        ' complete no keyword and write no CSV.
        _intRecordCount = 500
        Run("btnstartkeyword", "wheel", "lamp")
        Assert.True(isStopped)
        Assert.Empty(CurrentRecordQueue)
        Assert.Empty(arrCompleteKeyword)
        Assert.False(File.Exists(Csv))
    End Sub

    <Fact>
    Public Sub CrawlingTextRules()
        Dim crawl As New GeneralCrawlingMethods()
        Assert.Equal("b", crawl.str_GetSubString("<a>b</a><a>c</a>", "<a>", "</a>"))
        ' A start marker with no end marker after it gives "". In the same way, the trailing
        ' "<a>d" below adds nothing to the array.
        Assert.Equal("", crawl.str_GetSubString("<a>b", "<a>", "</a>"))
        Assert.Equal(New Object() {"b", "c"}, crawl.arr_GetArray("<a>b</a><a>c</a><a>d", "<a>", "</a>").ToArray())
        ' Tags are removed, "&amp;" becomes "&", and both the CRLF-plus-tab and the three spaces
        ' shrink to one space each.
        Assert.Equal("A & B C", crawl.str_Replace_junkcharacter("<b>A</b> &amp;" & vbCrLf & vbTab & "B   C"))
        ' Item 999 is not in the catalogue, so the stub answers 404, GetResponse throws, and the
        ' catch turns that into "ERROR: " text.
        Assert.StartsWith("ERROR: ", crawl.str_Getpagesource("http://cgi.ebay.com/ws/eBayISAPI.dll?ViewItem&item=999"))
    End Sub

    <Fact>
    Public Sub CsvRowQuotesFieldsAndStartsWithHeader()
        Dim csvWriter As New Online_shopping_scraper.DataLayer.XmlMethod()
        csvWriter.Write_Data_To_CSV(Csv, "Ebay", "1", "A ""big"", red", "", "", "", "", "", "u")
        csvWriter.Write_Data_To_CSV(Csv, "Ebay", "2", "", "", "", "", "", "", "u")
        Dim lines As String() = File.ReadAllLines(Csv)
        Assert.Equal(3, lines.Length)
        Assert.StartsWith("""Site"",", lines(0))
        ' Embedded quotes are doubled and the comma stays inside the quoted field. The header plus
        ' two rows gives the 3 lines checked above.
        Assert.Equal("""Ebay"",""1"",""A """"big"""", red"","""","""","""","""","""",""u""", lines(1))
    End Sub
End Class
