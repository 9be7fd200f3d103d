''' <summary>
''' Starts the example with its own command (example/run) and stops it afterwards; the browser
''' tests share one headless Chromium.
''' </summary>
Public Class ServedExample
    Implements IDisposable

    ''' <summary>
    ''' Holds the example's address, which is whatever the run script prints to standard output,
    ''' with surrounding whitespace trimmed off.
    ''' </summary>
    Public ReadOnly Url As String
    ''' <summary>
    ''' Holds the full path of the example's run script. The constructor calls it with no argument
    ''' to start the example, and Dispose calls it with "stop".
    ''' </summary>
    Private ReadOnly run As String
    ''' <summary>
    ''' Starts as Nothing and is created on the first read of Browser. Every test in the fixture
    ''' then reuses it, and Dispose quits it.
    ''' </summary>
    Private m_browser As ChromeDriver

    Public Sub New()
        ' Starts from the real output folder, found through CodeBase, and climbs one parent at a
        ' time until a folder holds example/run. If no ancestor holds it, GetDirectoryName reaches
        ' Nothing at the root and Path.Combine throws.
        Dim dir As String = Path.GetDirectoryName(New Uri(GetType(ServedExample).Assembly.CodeBase).LocalPath)
        Do Until File.Exists(Path.Combine(dir, "example", "run"))
            dir = Path.GetDirectoryName(dir)
        Loop
        run = Path.Combine(dir, "example", "run")
        ' The path is wrapped in quotes so that bash keeps a path with spaces as one argument.
        Url = Bash("""" & run & """").Trim()
    End Sub

    Private Shared Function Bash(ByVal args As String) As String
        ' Shell execution is turned off because redirecting standard output requires it. Standard
        ' output is read to the end before WaitForExit, so a full pipe cannot stall the child
        ' process. A nonzero exit code throws, with the arguments in the message.
        Using p As Process = Process.Start(New ProcessStartInfo("bash", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception("bash " & args & " failed")
            Return output
        End Using
    End Function

    Public ReadOnly Property Browser As ChromeDriver
        Get
            ' Chromium is started only once per fixture, on first use. Tests that never touch
            ' Browser start no browser, which is why Dispose checks for Nothing.
            If m_browser Is Nothing Then
                Dim options As New ChromeOptions() With {.BinaryLocation = "/usr/bin/chromium"}
                ' The profile folder gets a fresh GUID name, so each browser starts with an empty
                ' profile and shares none with any other run.
                options.AddArguments("--headless", "--no-sandbox", "--disable-gpu", "--no-first-run", "--disable-background-networking",
                                     "--disable-component-update", "--disable-sync", "--user-data-dir=" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()))
                m_browser = New ChromeDriver(ChromeDriverService.CreateDefaultService("/usr/bin", "chromedriver"), options)
            End If
            Return m_browser
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The browser is quit before the example is stopped, and the stop runs even when no
        ' browser was made.
        If m_browser IsNot Nothing Then m_browser.Quit()
        Bash("""" & run & """ stop")
    End Sub
End Class

''' <summary>The jobs as a page author and a visitor meet them: the example served by its host.</summary>
Public Class ExampleTests
    Implements IClassFixture(Of ServedExample)

    ''' <summary>
    ''' xUnit makes one ServedExample for the whole class, passes it to each test's constructor, and
    ''' disposes it after the last test.
    ''' </summary>
    Private ReadOnly example As ServedExample

    Public Sub New(ByVal example As ServedExample)
        Me.example = example
    End Sub

    <Fact>
    Public Sub APostedPageShowsItsRecords()
        Using client As New WebClient() With {.Encoding = Text.Encoding.UTF8}
            Dim html As String = client.DownloadString(example.Url)
            ' The view state is HTML-encoded inside the attribute. It is decoded first, then
            ' escaped again for the form body, so the server gets back the exact bytes it sent.
            Dim state As String = WebUtility.HtmlDecode(Regex.Match(html, "id=""__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value)
            client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            ' Posting 7 as Pager1 selects page 7. The asserted text implies ten records a page:
            ' the first record is 6×10+1=61, and the last is the smaller of 70 and 95, which is
            ' 70. The title comes from the tooltips set on every load.
            html = client.UploadString(example.Url, "__VIEWSTATE=" & Uri.EscapeDataString(state) & "&Pager1=7")
            Assert.Contains("<span id=""Result"">Page 7: records 61 to 70</span>", html)
            Assert.Contains("class=pagerLinkSel_Pager1 title=""Records 61 to 70""><span class=pagerPageNo_Pager1>7</span>", html)
        End Using
    End Sub

    <Fact>
    Public Sub TheScriptIsServedByWebResource()
        Using client As New WebClient()
            ' The script address is HTML-encoded in the src attribute. It is decoded, then
            ' resolved against the page's address.
            Dim src As String = Regex.Match(client.DownloadString(example.Url), "<script src=""(/WebResource.axd[^""]*)""").Groups(1).Value
            Dim script As String = client.DownloadString(New Uri(New Uri(example.Url), WebUtility.HtmlDecode(src)))
            Assert.Contains("function MyDataPagerSelectPage(", script)
            ' ResponseHeaders describes the last download, which is the script and not the page.
            Assert.Equal("text/javascript", client.ResponseHeaders(HttpResponseHeader.ContentType))
        End Using
    End Sub

    Private Function Open() As ChromeDriver
        Dim browser As ChromeDriver = example.Browser
        ' Each test begins with a fresh GET, so the page state one test leaves behind in the
        ' shared browser does not carry into the next.
        browser.Navigate().GoToUrl(example.Url)
        Return browser
    End Function

    Private Shared Function Result(ByVal browser As ChromeDriver) As String
        Return browser.FindElement(By.Id("Result")).Text
    End Function

    Private Shared Function Selected(ByVal browser As ChromeDriver) As String
        Return browser.FindElement(By.CssSelector("a.pagerLinkSel_Pager1")).Text
    End Function

    ''' <summary>Clicks what posts the page back, and waits for the page that comes back.</summary>
    Private Shared Sub ClickAndWait(ByVal browser As ChromeDriver, ByVal element As IWebElement)
        ' The marker lives only on the current window. A newly loaded document lacks it, so an
        ' undefined marker plus a complete document proves a postback came back. Polling runs 100
        ' times at 100 ms, about ten seconds, before it times out.
        browser.ExecuteScript("window.beforeClick = true")
        element.Click()
        For i As Integer = 1 To 100
            Try
                If CBool(browser.ExecuteScript("return window.beforeClick === undefined && document.readyState === 'complete'")) Then Return
            Catch e As WebDriverException
                ' The page is being replaced.
            End Try
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException("no page came back")
    End Sub

    ''' <summary>Clicks, and tells whether the page stayed, with time for a postback to begin.</summary>
    Private Shared Function ClickAndStay(ByVal browser As ChromeDriver, ByVal element As IWebElement) As Boolean
        ' If no navigation started within the fixed second, the marker is still true and the
        ' result is True.
        browser.ExecuteScript("window.beforeClick = true")
        element.Click()
        Threading.Thread.Sleep(1000)
        Return CBool(browser.ExecuteScript("return window.beforeClick === true"))
    End Function

    <Fact>
    Public Sub ClickingAPageNumberPostsThatPage()
        Dim browser As ChromeDriver = Open()
        ClickAndWait(browser, browser.FindElement(By.XPath("//a[span='3']")))
        Assert.Equal("Page 3: records 21 to 30", Result(browser))
        Assert.Equal("3", Selected(browser))
        ' From page 3 the next link (下一頁) posts page 4, whose records are 31 to 40.
        ClickAndWait(browser, browser.FindElement(By.PartialLinkText("下一頁")))
        Assert.Equal("Page 4: records 31 to 40", Result(browser))
    End Sub

    <Fact>
    Public Sub TheGoToBoxPostsTheTypedPage()
        Dim browser As ChromeDriver = Open()
        browser.FindElement(By.Id("txt_Pager1_MovePageNo")).SendKeys("8")
        ClickAndWait(browser, browser.FindElement(By.LinkText("移至該頁")))
        Assert.Equal("Page 8: records 71 to 80", Result(browser))
        Assert.Equal("8", Selected(browser))
    End Sub

    <Fact>
    Public Sub AnEmptyOrNonNumericGoToBoxChangesNothing()
        Dim browser As ChromeDriver = Open()
        ' The box is tried empty first, then holding "x"; neither may post the page.
        Assert.True(ClickAndStay(browser, browser.FindElement(By.LinkText("移至該頁"))))
        browser.FindElement(By.Id("txt_Pager1_MovePageNo")).SendKeys("x")
        Assert.True(ClickAndStay(browser, browser.FindElement(By.LinkText("移至該頁"))))
    End Sub

    <Fact>
    Public Sub AnEllipsisOpensTheGoToLayer()
        Dim browser As ChromeDriver = Open()
        ' The ellipsis toggles the go-to layer. The first click opens it with ten links, the
        ' second removes it, and the third opens it again for the page-9 link.
        Dim ellipsis As IWebElement = browser.FindElement(By.CssSelector("a[onclick*='showPager']"))
        ellipsis.Click()
        Assert.Equal(10, browser.FindElements(By.CssSelector("div.pagerLayer_Pager1 a")).Count)
        ellipsis.Click()
        Assert.Empty(browser.FindElements(By.CssSelector("div.pagerLayer_Pager1")))
        ellipsis.Click()
        Dim page9 As IWebElement = browser.FindElement(By.XPath("//div[@class='pagerLayer_Pager1']/a[span='9']"))
        Assert.Equal("Records 81 to 90", page9.GetAttribute("title"))
        ClickAndWait(browser, page9)
        Assert.Equal("Page 9: records 81 to 90", Result(browser))
    End Sub

    <Fact>
    Public Sub ClientPageChangedReceivesThePageInsteadOfAPostback()
        Dim browser As ChromeDriver = Open()
        ' The example names no function, so the test names one as ClientPageChanged would.
        browser.ExecuteScript("window.Pager1$callJS = 'onPage'; window.onPage = function (page) { window.picked = page; };")
        Assert.True(ClickAndStay(browser, browser.FindElement(By.XPath("//a[span='4']"))))
        ' The click on page 4 must call onPage(4) and not navigate. WebDriver returns JavaScript
        ' numbers as Long, hence 4L.
        Assert.Equal(4L, browser.ExecuteScript("return window.picked"))
    End Sub
End Class
