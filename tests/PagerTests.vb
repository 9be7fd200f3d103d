''' <summary>
''' The server-side jobs, each through a page served in ASP.NET hosting. The Shared functions that
''' build and serve the pages run in the hosting domain; the tests check what they return.
''' </summary>
Public Class PagerTests
    Private Shared Function Hosted(ByVal name As String) As String
        ' Runs the named Shared function in the hosting domain and converts its result to String.
        ' Functions that return String() are called through AspNetHost.Run directly instead.
        Return CStr(AspNetHost.Run(GetType(PagerTests), name))
    End Function

    ''' <summary>The targets of the pager's links, in the order they are drawn.</summary>
    Private Shared Function Links(ByVal html As String) As Integer()
        ' Collects the page argument of each MyDataPagerSelectPage call for pager1, in document
        ' order. Previous and next links are counted as well, and plain-text pages yield none.
        Return Regex.Matches(html, "MyDataPagerSelectPage\('pager1', '(\d+)'\)").Cast(Of Match)().Select(Function(m) CInt(m.Groups(1).Value)).ToArray()
    End Function

    Private Shared Function Ellipses(ByVal html As String) As Integer
        ' Each ellipsis link calls showPager(this) once, so the count equals the number of
        ' ellipses drawn.
        Return Regex.Matches(html, "showPager\(this\)").Count
    End Function

    ''' <summary>
    ''' Posts the values back in turn to a page holding the pager that make returns. Gives what
    ''' PageChanged saw on the last request ("page:SDataNo-EDataNo", or "none"), "|", and its HTML.
    ''' </summary>
    Private Shared Function PostTo(ByVal make As Func(Of Page, Pager), ByVal ParamArray values() As String) As String
        ' The make lambda runs on every request served, resetting changed to "none" and attaching
        ' a fresh handler. Only an event raised on the last request therefore survives.
        Dim changed As String = Nothing
        Dim html As String = AspNetHost.PostBack(Function(p)
                                                     Dim pager As Pager = make(p)
                                                     changed = "none"
                                                     AddHandler pager.PageChanged, Sub() changed = String.Format("{0}:{1}-{2}", pager.CurrentPage, pager.SDataNo, pager.EDataNo)
                                                     Return pager
                                                 End Function, values)
        Return changed & "|" & html
    End Function

    Private Shared Function Pages95(ByVal p As Page) As Pager
        ' 95 records at 10 a page make 10 pages, and the last holds records 91 to 95.
        Return New Pager With {.DataQty = 95, .PageSize = 10}
    End Function

    Public Shared Function RenderWindow() As String
        ' 200 records at 10 a page make 20 pages. Display 5 centres a window of five on page 10.
        Return AspNetHost.Serve(Function(p) New Pager With {.DataQty = 200, .PageSize = 10, .Display = 5, .CurrentPage = 10})
    End Function

    <Fact>
    Public Sub RendersTheWindowAroundTheCurrentPage()
        Dim html As String = Hosted(NameOf(RenderWindow))
        ' Previous, page 1, the window 8..12, the last page, next.
        Assert.Equal({9, 1, 8, 9, 10, 11, 12, 20, 11}, Links(html))
        Assert.Equal(2, Ellipses(html))
        ' No tooltips are set, so the selected link's title is empty.
        Assert.Contains("class=pagerLinkSel_pager1 title=""""><span class=pagerPageNo_pager1>10</span>", html)
        Assert.Contains("共&nbsp;200&nbsp;筆資料", html)
        Assert.Contains("var pager1$pagerPageCount = 20;", html)
        Assert.Contains("span.pagerPageNo_pager1 {", html)
    End Sub

    Public Shared Function RenderOnePageGaps() As String
        ' 70 records make 7 pages, and the window around page 4 covers 2 to 6. Previous is 3 and
        ' next is 5.
        Return AspNetHost.Serve(Function(p) New Pager With {.DataQty = 70, .PageSize = 10, .Display = 5, .CurrentPage = 4})
    End Function

    <Fact>
    Public Sub AGapOfOnePageGetsNoEllipsis()
        Dim html As String = Hosted(NameOf(RenderOnePageGaps))
        ' The window 2..6 leaves out only page 1 before it and page 7 after it.
        Assert.Equal({3, 1, 2, 3, 4, 5, 6, 7, 5}, Links(html))
        Assert.Equal(0, Ellipses(html))
    End Sub

    Public Shared Function RenderShortLists() As String()
        ' The first pager has 5 pages and a window of 9, so the window covers just 1 to 5. The
        ' second has no data, and its previous and next links point to page 1 itself.
        Return {AspNetHost.Serve(Function(p) New Pager With {.DataQty = 50, .PageSize = 10, .Display = 9, .CurrentPage = 3}),
                AspNetHost.Serve(Function(p) New Pager With {.DataQty = 0, .PageSize = 10})}
    End Function

    <Fact>
    Public Sub ShortPageListsShowEachPageOnce()
        Dim html() As String = CType(AspNetHost.Run(GetType(PagerTests), NameOf(RenderShortLists)), String())
        ' A window wider than the five pages.
        Assert.Equal({2, 1, 2, 3, 4, 5, 4}, Links(html(0)))
        ' No data: one page.
        Assert.Equal({1, 1, 1}, Links(html(1)))
        Assert.Equal(0, Ellipses(html(0)) + Ellipses(html(1)))
    End Sub

    Public Shared Function RenderWithoutEndLinks() As String
        ' With both link pairs off, only the window 8..12 stays. The gaps on either side still get
        ' their two ellipses.
        Return AspNetHost.Serve(Function(p) New Pager With {.DataQty = 200, .PageSize = 10, .Display = 5, .CurrentPage = 10, .OutputFirstAndLastLinks = False, .OutputNextPrevLinks = False})
    End Function

    <Fact>
    Public Sub FirstLastAndNextPreviousLinksCanBeLeftOut()
        Dim html As String = Hosted(NameOf(RenderWithoutEndLinks))
        Assert.Equal({8, 9, 10, 11, 12}, Links(html))
        Assert.Equal(2, Ellipses(html))
        Assert.DoesNotContain("上一頁", html)
    End Sub

    Public Shared Function PostPage3() As String
        Return PostTo(AddressOf Pages95, "3")
    End Function

    <Fact>
    Public Sub APostedPageRaisesPageChanged()
        Dim result As String = Hosted(NameOf(PostPage3))
        Assert.StartsWith("3:21-30|", result)
        Assert.Contains("class=pagerLinkSel_pager1 title=""""><span class=pagerPageNo_pager1>3</span>", result)
    End Sub

    Public Shared Function PostPagesOutOfRange() As String
        ' Only the part before "|" is kept from each post. A posted 50 becomes page 10, reported
        ' as 91-100, and a posted 0 becomes page 1, reported as 1-10.
        Return PostTo(AddressOf Pages95, "50").Split("|"c)(0) & " " & PostTo(AddressOf Pages95, "0").Split("|"c)(0)
    End Function

    <Fact>
    Public Sub APostedPageIsKeptWithinThePageCount()
        Assert.Equal("10:91-100 1:1-10", Hosted(NameOf(PostPagesOutOfRange)))
    End Sub

    Public Shared Function PostPage3ThenNoNumber() As String()
        ' Each case first posts 3 and then a value with no usable page. The last one, 99999999999,
        ' is beyond the Integer range.
        Return {PostTo(AddressOf Pages95, "3", ""), PostTo(AddressOf Pages95, "3", "abc"), PostTo(AddressOf Pages95, "3", "99999999999")}
    End Function

    <Fact>
    Public Sub AnEmptyNonNumericOrTooLongPostedValueChangesNothing()
        For Each result As String In CType(AspNetHost.Run(GetType(PagerTests), NameOf(PostPage3ThenNoNumber)), String())
            Assert.StartsWith("none|", result)
            ' The current page came back from view state.
            Assert.Contains("class=pagerLinkSel_pager1 title=""""><span class=pagerPageNo_pager1>3</span>", result)
        Next
    End Sub

    Public Shared Function PostToAPagerSetOnlyOnce() As String
        ' Only the first GET configures the pager; on postback it is built bare. After posting 3
        ' at 20 a page, the records are 2×20+1=41 to 3×20=60, and the page count is 95/20 rounded
        ' up, 5. The disabled pager still takes the posted page but draws no links.
        Return PostTo(Function(p) If(p.IsPostBack, New Pager(), New Pager With {.DataQty = 95, .PageSize = 20, .EnablePager = False}), "3")
    End Function

    <Fact>
    Public Sub ControlStateKeepsTheCountsAndEnablePager()
        Dim result As String = Hosted(NameOf(PostToAPagerSetOnlyOnce))
        Assert.StartsWith("3:41-60|", result)
        Assert.Contains("var pager1$pagerPageCount = 5;", result)
        Assert.Contains("共&nbsp;95&nbsp;筆資料", result)
        Assert.DoesNotContain("<a ", result)
    End Sub

    Public Shared Function RenderTooltips() As String
        Return AspNetHost.Serve(Function(p)
                                    Dim pager As New Pager With {.DataQty = 30, .PageSize = 10}
                                    ' Three pages get only two tooltips. The third becomes an
                                    ' empty string in the client array, and both given tooltips
                                    ' are HTML-encoded.
                                    pager.SetTooltips({"<one>", "Tom & Jerry"})
                                    Return pager
                                End Function)
    End Function

    <Fact>
    Public Sub SetTooltipsTitlesThePageLinksAndFillsTheClientArray()
        Dim html As String = Hosted(NameOf(RenderTooltips))
        Assert.Contains("title=""&lt;one&gt;""><span class=pagerPageNo_pager1>1</span>", html)
        Assert.Contains("title=""Tom &amp; Jerry""><span class=pagerPageNo_pager1>2</span>", html)
        ' The next link is titled with page 2's tooltip.
        Assert.Contains("title=""Tom &amp; Jerry"">下一頁", html)
        Assert.Contains("var pager1$tooltipsArr = [""&lt;one&gt;"",""Tom &amp; Jerry"",""""];", html)
    End Sub

    Public Shared Function RenderDisabled() As String
        ' A disabled pager keeps its window and ellipsis text but draws spans in place of links.
        ' The go-to control becomes a span too.
        Return AspNetHost.Serve(Function(p) New Pager With {.DataQty = 200, .PageSize = 10, .Display = 5, .CurrentPage = 10, .EnablePager = False, .EllipsisText = "..."})
    End Function

    <Fact>
    Public Sub ADisabledPagerDrawsPlainText()
        Dim html As String = Hosted(NameOf(RenderDisabled))
        Assert.DoesNotContain("<a ", html)
        Assert.Contains("<span class=pagerPageNo_pager1>1</span>...<span class=pagerPageNo_pager1>8</span>", html)
        Assert.Contains("<span class=pagerLink_pager1 title="""">移至該頁</span>", html)
    End Sub

    Private Shared Function Configured() As Pager
        ' Configured builds a fresh pager on every call, so each Serve renders its own instance
        ' with the same settings.
        Dim pager As New Pager With {.DataQty = 95, .PageSize = 10, .Display = 5, .CurrentPage = 4, .EllipsisText = "~",
            .PageLinkForeColor = "navy", .MainTableStyle = "width:80%", .ClientPageChanged = "onPage", .OutputNextPrevLinks = False}
        pager.SetTooltips({"first"})
        Return pager
    End Function

    Public Shared Function RenderConfiguredAndClone() As String()
        ' The clone is taken before any change. The original then has PageCount set to 3 before
        ' being cloned, and that clone must still report 10, the count from 95 records at 10 a
        ' page.
        Dim clone As Pager = CType(Configured().Clone(), Pager)
        Dim original As Pager = Configured()
        original.PageCount = 3
        Return {AspNetHost.Serve(Function(p) Configured()), AspNetHost.Serve(Function(p) clone), CStr(CType(original.Clone(), Pager).PageCount)}
    End Function

    <Fact>
    Public Sub ACloneHasTheSameSettingsAndCountsItsOwnPages()
        Dim result() As String = CType(AspNetHost.Run(GetType(PagerTests), NameOf(RenderConfiguredAndClone)), String())
        Assert.Equal(result(0), result(1))
        Assert.Equal("10", result(2))
    End Sub

    Public Shared Function RenderAppearance() As String
        ' Each colour must land in its own CSS rule. FontSize repeats in the link, selected-link
        ' and number-box rules, and the padding and border widths become pixels.
        Return AspNetHost.Serve(Function(p) New Pager With {.DataQty = 200, .PageSize = 10, .CurrentPage = 10, .FontSize = "12px",
            .PageLinkForeColor = "#111", .PageLinkBackColor = "#222", .PageLinkHoverForeColor = "#333", .PageLinkHoverBackColor = "#444",
            .PageLinkSelectedForeColor = "#555", .PageLinkSelectedBackColor = "#666", .PageNumberBoxPadding = 7,
            .PageNumberBoxBorderWidth = 3, .PageNumberBoxBorderColor = "#777", .EllipsisText = "[more]", .MainTableStyle = "width:90%"})
    End Function

    <Fact>
    Public Sub AppearanceSettingsGoIntoTheMarkup()
        Dim html As String = Hosted(NameOf(RenderAppearance))
        Assert.Contains("a.pagerLink_pager1 { color:#111; text-decoration:none; font-size:12px; }", html)
        Assert.Contains("a.pagerLink_pager1 span { background-color:#222; }", html)
        Assert.Contains("a.pagerLink_pager1:hover { color:#333; }", html)
        Assert.Contains("a.pagerLink_pager1:hover span { background-color:#444; }", html)
        Assert.Contains("a.pagerLinkSel_pager1 { color:#555; text-decoration:none; font-weight:bold; font-size:12px; }", html)
        Assert.Contains("a.pagerLinkSel_pager1 span { background-color:#666; }", html)
        Assert.Contains("span.pagerPageNo_pager1 { height:1; cursor:hand; padding:7px; margin-left:2px; margin-right:2px; border:3px solid #777; font-size:12px; }", html)
        Assert.Contains(">[more]</a>", html)
        Assert.Contains("<table border=0 cellpadding=0 cellspacing=0 style=""width:90%"">", html)
    End Sub

    ''' <summary>A pager whose type lies outside App.dll, so no embedded script comes with it.</summary>
    Public Class PagerOutsideApp
        Inherits Pager
    End Class

    Public Shared Function RenderScriptIncludes() As String()
        ' Pages95 lives in App.dll and gets its script from WebResource.axd. The subclass instead
        ' gets MyDataPager.js appended to its ScriptPath.
        Return {AspNetHost.Serve(AddressOf Pages95),
                AspNetHost.Serve(Function(p) New PagerOutsideApp With {.DataQty = 95, .ScriptPath = "/scripts/"})}
    End Function

    <Fact>
    Public Sub TheScriptComesFromTheEmbeddedResourceElseFromScriptPath()
        Dim html() As String = CType(AspNetHost.Run(GetType(PagerTests), NameOf(RenderScriptIncludes)), String())
        Assert.Matches("<script src=""/WebResource.axd\?d=[^""]+"" type=""text/javascript""></script>", html(0))
        Assert.Contains("<script src=""/scripts/MyDataPager.js"" type=""text/javascript""></script>", html(1))
    End Sub

    <Theory>
    <InlineData(95, 10, 10)>
    <InlineData(100, 10, 10)>
    <InlineData(0, 10, 1)>
    Public Sub PageCountComesFromDataQtyAndPageSize(ByVal dataQty As Integer, ByVal pageSize As Integer, ByVal pageCount As Integer)
        ' The page count is 95/10 rounded up, which is 10; exactly 100 records give 10; and no
        ' records still give one page. This runs outside the hosting domain.
        Assert.Equal(pageCount, New Pager With {.PageSize = pageSize, .DataQty = dataQty}.PageCount)
    End Sub
End Class
