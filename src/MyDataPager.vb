' Renders a server-side pager as one HTML table: previous and next links, a sliding window of
' numbered page links with optional first and last links and ellipses, a digits-only go-to-page
' box, a total record count, and a trailing hidden field. PageCount is derived from DataQty and
' PageSize whenever either is assigned and again on Load. PageCount, PageSize, DataQty and
' EnablePager survive postbacks in control state, while the current page travels in ViewState
' under a ClientID-based key. Load registers a client script include, and the rendered links
' invoke script functions by name. On postback LoadPostData reads the posted page number, and when
' it parses, RaisePostDataChangedEvent raises PageChanged.
Imports System.ComponentModel
Imports System.Web.UI

Namespace MyDataPager
''' <summary>
''' Inherits Control rather than a styled web control, so every visual setting comes from the string
''' and number properties below and is emitted by Render as a style block scoped to this instance.
''' </summary>
<System.Drawing.ToolboxBitmapAttribute(GetType(MyDataPager), "MyDataPager.MyDataPagerIcon.bmp")> _
<ToolboxData("<{0}:MyDataPager runat=""server""  />")> _
Public Class MyDataPager
    Inherits Control
    Implements ICloneable
    Implements IPostBackDataHandler

    ''' <summary>
    ''' Width of the numbered window. Render treats -1 as "show every page" and assigns -1 itself
    ''' when PageCount is 1 or less; that assignment stays in effect for the rest of the request.
    ''' </summary>
    <Category("Appearance"), Description("Number of page numbers to display in the list"), DefaultValue(10)> _
    Property Display() As Integer
        Get
            Return m_display
        End Get
        Set(ByVal Value As Integer)
            m_display = Value
        End Set
    End Property
    ''' <summary>
    ''' Normally computed by SetPageCount. A value assigned here is overwritten the next time
    ''' PageSize or DataQty is set, and again when the control loads.
    ''' </summary>
    <Category("Misc"), Description("總頁數")> _
    Property PageCount() As Integer
        Get
            Return m_pageCount
        End Get
        Set(ByVal Value As Integer)
            m_pageCount = Value
        End Set
    End Property
    <Category("Misc"), Description("每頁資料筆數")> _
    Property PageSize() As Integer
        Get
            Return m_pageSize
        End Get
        Set(ByVal Value As Integer)
            ' Recomputing in both the PageSize and DataQty setters keeps PageCount consistent
            ' whichever of the two is assigned first.
            m_pageSize = Value
            SetPageCount()
        End Set
    End Property

    <Category("Misc"), Description("資料筆數")> _
    Property DataQty() As Integer
        Get
            Return m_DataQty
        End Get
        Set(ByVal Value As Integer)
            m_DataQty = Value
            SetPageCount()
        End Set
    End Property

    ''' <summary>
    ''' One-based number of the first record on the current page, e.g. PageSize 10 on page 3 gives
    ''' 10*2+1 = 21. Reading CurrentPage here also clamps it and writes it to ViewState.
    ''' </summary>
    <Category("Misc"), Description("指定頁面第一筆資料起始流水號")> _
    ReadOnly Property SDataNo() As Integer
        Get
            Return PageSize * (CurrentPage - 1) + 1
        End Get
    End Property
    ''' <summary>
    ''' Not capped at DataQty: with PageSize 10, page 3 and 25 records this still gives 30.
    ''' </summary>
    <Category("Misc"), Description("指定頁面第一筆資料起始流水號")> _
    ReadOnly Property EDataNo() As Integer
        Get
            Return PageSize * CurrentPage
        End Get
    End Property

    ''' <summary>
    ''' Reading clamps the stored page into 1..PageCount and writes the result back to ViewState, so
    ''' this getter has side effects. The lower bound is applied last, so a PageCount of 0 still
    ''' yields 1.
    ''' </summary>
    <Browsable(False)> _
    Property CurrentPage() As Integer
        Get
            If m_currentPage > PageCount Then m_currentPage = PageCount
            If m_currentPage < 1 Then m_currentPage = 1
            Me.ViewState(Me.ClientID & "_CurrentPage") = m_currentPage
            Return m_currentPage
        End Get
        Set(ByVal Value As Integer)
            ' Stores the raw value. Clamping happens only on the next read, and Render uses the
            ' field directly, so it sees whatever was last assigned unless this property was read
            ' in between.
            m_currentPage = Value
            Me.ViewState(Me.ClientID & "_CurrentPage") = m_currentPage
        End Set
    End Property
    <Category("Appearance"), Description("Number of pages available in the data source")> _
    Property OutputNextPrevLinks() As Boolean
        Get
            Return m_outputNextPrevLinks
        End Get
        Set(ByVal Value As Boolean)
            m_outputNextPrevLinks = Value
        End Set
    End Property
    <Category("Appearance"), Description("Number of pages available in the data source")> _
    Property DisabledNextPrevStyle() As String
        Get
            Return m_disabledNextPrevStyle
        End Get
        Set(ByVal value As String)
            m_disabledNextPrevStyle = value
        End Set
    End Property
    <Category("Appearance"), Description("Number of pages available in the data source")> _
    Property NavigatePreviousText() As String
        Get
            Return m_navigatePreviousText
        End Get
        Set(ByVal Value As String)
            m_navigatePreviousText = Value
        End Set
    End Property
    <Category("Appearance"), Description("Number of pages available in the data source")> _
    Property NavigateNextText() As String
        Get
            Return m_navigateNextText
        End Get
        Set(ByVal Value As String)
            m_navigateNextText = Value
        End Set
    End Property
    <Category("Appearance"), Description("Number of pages available in the data source"), DefaultValue("")> _
    Property MainTableStyle() As String
        Get
            Return m_mainTableStyle
        End Get
        Set(ByVal Value As String)
            m_mainTableStyle = Value
        End Set
    End Property

    <Category("Misc"), Description("Location of MyDataPager.js"), DefaultValue("")> _
    Property ScriptPath() As String
        Get
            Return m_scriptPath
        End Get
        Set(ByVal Value As String)
            m_scriptPath = Value
        End Set
    End Property
    <Category("Appearance"), Description("Determines whether to output the first and last page links")> _
    Property OutputFirstAndLastLinks() As Boolean
        Get
            Return m_outputFirstAndLastLinks
        End Get
        Set(ByVal Value As Boolean)
            m_outputFirstAndLastLinks = Value
        End Set
    End Property
    <Category("Behavior"), Description("Determines whether clicking the ellipses should display the Go-to-page layer")> _
    Property EnablePager() As Boolean
        Get
            Return m_enablePager
        End Get
        Set(ByVal Value As Boolean)
            m_enablePager = Value
        End Set
    End Property
    <Category("Appearance")> _
    Property FontSize() As String
        Get
            Return m_fontSize
        End Get
        Set(ByVal Value As String)
            m_fontSize = Value
        End Set
    End Property
    <Category("Appearance")> _
    Property PageLinkForeColor() As String
        Get
            Return m_pageLinkForeColor
        End Get
        Set(ByVal Value As String)
            m_pageLinkForeColor = Value
        End Set
    End Property
    <Category("Appearance")> _
    Property PageLinkBackColor() As String
        Get
            Return m_pageLinkBackColor
        End Get
        Set(ByVal Value As String)
            m_pageLinkBackColor = Value
        End Set
    End Property
    <Category("Appearance")> _
    Property PageLinkHoverForeColor() As String
        Get
            Return m_pageLinkHoverForeColor
        End Get
        Set(ByVal Value As String)
            m_pageLinkHoverForeColor = Value
        End Set
    End Property
    <Category("Appearance")> _
    Property PageLinkHoverBackColor() As String
        Get
            Return m_pageLinkHoverBackColor
        End Get
        Set(ByVal Value As String)
            m_pageLinkHoverBackColor = Value
        End Set
    End Property
    <Category("Appearance")> _
    Property PageLinkSelectedForeColor() As String
        Get
            Return m_pageLinkSelectedForeColor
        End Get
        Set(ByVal Value As String)
            m_pageLinkSelectedForeColor = Value
        End Set
    End Property
    <Category("Appearance")> _
    Property PageLinkSelectedBackColor() As String
        Get
            Return m_pageLinkSelectedBackColor
        End Get
        Set(ByVal Value As String)
            m_pageLinkSelectedBackColor = Value
        End Set
    End Property
    <Category("Appearance")> _
    Property PageNumberBoxPadding() As Integer
        Get
            Return m_pageNumberBoxPadding
        End Get
        Set(ByVal Value As Integer)
            m_pageNumberBoxPadding = Value
        End Set
    End Property
    <Category("Appearance")> _
    Property PageNumberBoxBorderWidth() As Integer
        Get
            Return m_pageNumberBoxBorderWidth
        End Get
        Set(ByVal Value As Integer)
            m_pageNumberBoxBorderWidth = Value
        End Set
    End Property
    <Category("Appearance")> _
    Property PageNumberBoxBorderColor() As String
        Get
            Return m_pageNumberBoxBorderColor
        End Get
        Set(ByVal Value As String)
            m_pageNumberBoxBorderColor = Value
        End Set
    End Property
    <Category("Appearance")> _
    Property EllipsisText() As String
        Get
            Return m_ellipsisText
        End Get
        Set(ByVal Value As String)
            m_ellipsisText = Value
        End Set
    End Property
    ''' <summary>
    ''' Written into the page as the ClientID-prefixed callJS variable, inside single quotes, by the
    ''' script block in Render.
    ''' </summary>
    <Category("Behavior"), Description("Specify a JS function to handle the page-change (overriding the default Postback behavior)")> _
    Property ClientPageChanged() As String
        Get
            Return m_clientPageChanged
        End Get
        Set(ByVal Value As String)
            m_clientPageChanged = Value
        End Set
    End Property
    ''' <summary>
    ''' Raised through OnPageChanged after a postback that carried a parseable page number.
    ''' </summary>
    Public Event PageChanged As EventHandler

    Private m_display As Integer = 10
    Private m_pageCount As Integer = 10
    Private m_pageSize As Integer = 10
    ''' <summary>
    ''' Zero records makes SetPageCount fall back to a PageCount of 1.
    ''' </summary>
    Private m_DataQty As Integer = 0
    Private m_currentPage As Integer = 1
    Private m_outputNextPrevLinks As Boolean = True
    Private m_fontSize As String = "9pt"
    Private m_enablePager As Boolean = True
    Private m_outputFirstAndLastLinks As Boolean = True
    Private m_scriptPath As String = ""
    Private m_mainTableStyle As String = ""
    Private m_navigateNextText As String = "Next &#187;"
    Private m_navigatePreviousText As String = "&#171; Previous"
    Private m_disabledNextPrevStyle As String = "display:none"
    Private m_pageLinkForeColor As String = Nothing
    Private m_pageLinkBackColor As String = Nothing
    Private m_pageLinkHoverForeColor As String = Nothing
    Private m_pageLinkHoverBackColor As String = Nothing
    Private m_pageLinkSelectedForeColor As String = "red"
    Private m_pageLinkSelectedBackColor As String = Nothing
    Private m_pageNumberBoxPadding As Integer = 5
    Private m_pageNumberBoxBorderWidth As Integer = 1
    Private m_pageNumberBoxBorderColor As String = "#ccc"
    Private m_ellipsisText As String = " &#133; "
    Private m_clientPageChanged As String = Nothing
    ''' <summary>
    ''' Indexed by zero-based page: entry n is the title for page n+1. While Nothing, getTooltipText
    ''' returns empty titles and the client array is empty.
    ''' </summary>
    Private tooltips() As String = Nothing

    ''' <summary>
    ''' Registering is what makes the framework call SaveControlState and LoadControlState, so the
    ''' paging numbers persist even when ViewState is disabled for the page.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        Me.Page.RegisterRequiresControlState(Me)
    End Sub
    ''' <summary>
    ''' The array positions are the contract with LoadControlState, so a new field must be added to
    ''' both in the same order. The current page is kept in ViewState instead.
    ''' </summary>
    Protected Overrides Function SaveControlState() As Object
        Return New Object() {m_pageCount, m_pageSize, m_DataQty, m_enablePager}
    End Function
    Protected Overrides Sub LoadControlState(ByVal state As Object)
        ' Assumes the four-element shape written by SaveControlState; CInt and CBool convert the
        ' boxed values back.
        Dim a() As Object = state
        m_pageCount = CInt(a(0))
        m_pageSize = CInt(a(1))
        m_DataQty = CInt(a(2))
        m_enablePager = CBool(a(3))
    End Sub
    ''' <summary>
    ''' Ceiling division, e.g. DataQty 25 and PageSize 10 give 25\10 = 2 plus 1 for the remainder 5,
    ''' so 3 pages. A zero or negative DataQty or PageSize yields 1, so PageCount never drops below
    ''' 1 through this path.
    ''' </summary>
    Private Sub SetPageCount()
        Dim pc As Integer
        If DataQty > 0 AndAlso PageSize > 0 Then
            pc = 1
        Else
            pc = 0
        End If

        If pc = 1 Then
            pc = DataQty \ PageSize
            If DataQty Mod PageSize <> 0 Then
                pc += 1
            End If
            PageCount = pc
        Else
            PageCount = 1
        End If
    End Sub

    ''' <summary>
    ''' Recomputes PageCount after control state or markup values have been applied, so Render and
    ''' CurrentPage clamping see the final count.
    ''' </summary>
    Private Sub MyDataPager_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetPageCount()

        Dim useLocalScript As Boolean
        useLocalScript = False
        ' Prefers a copy of the script embedded in this assembly. Any manifest resource name
        ' ending in ".MyDataPager.js" switches to the web resource URL below.
        For Each sr As String In Me.GetType().Assembly.GetManifestResourceNames()
            If sr.EndsWith(".MyDataPager.js") Then
                useLocalScript = True
                Exit For
            End If
        Next
        ' Without an embedded resource the file name is appended to ScriptPath verbatim, so
        ' ScriptPath must end with a separator or be empty for a relative path.
        Dim pathToScript As String = If(useLocalScript, Page.ClientScript.GetWebResourceUrl(Me.GetType(), "MyDataPager.MyDataPager.js"), m_scriptPath & "MyDataPager.js")

        ' The fixed key means several pagers on one page register the script only once.
        Page.ClientScript.RegisterClientScriptInclude("MyDataPager_js", pathToScript)
    End Sub

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Dim iStart As Integer
        ' With one page or none, every page is listed instead of building a centered window.
        If PageCount <= 1 Then
            Display = -1
        End If

        Dim pager() As Integer
        If Display = -1 Then
            '// Display all page numbers
            ReDim pager(PageCount - 1)

            For i = 0 To pager.Length - 1
                pager(i) = i + 1
            Next
        Else
            ' Builds a window of Display consecutive page numbers around m_currentPage, then
            ' slides it to fit inside 1..PageCount.
            ReDim pager(Display - 1)

            '// Put the current page right in the center
            iStart = CInt(Math.Ceiling(Display / 2)) - 1
            pager(iStart) = m_currentPage

            For i = iStart - 1 To 0 Step -1
                pager(i) = pager(i + 1) - 1
            Next

            For i = iStart + 1 To pager.Length - 1
                pager(i) = pager(i - 1) + 1
            Next

            ' Slide left until the last slot fits, then right until the first is at least 1. E.g.
            ' Display 10, current page 7 and PageCount 9: 3..12 shifts to 0..9, then to 1..10.
            Do While (pager(pager.Length - 1) > PageCount)
                For i = 0 To pager.Length - 1
                    pager(i) -= 1
                Next
            Loop
            Do While (pager(0) <= 0)
                For i = 0 To pager.Length - 1
                    pager(i) += 1
                Next
            Loop

            ' Trailing slots still beyond PageCount become -1 sentinels; the example above ends as
            ' 1..9 followed by -1. The numbering loop stops at the first -1.
            For i = pager.Length - 1 To 0 Step -1
                If pager(i) > PageCount Then
                    pager(i) = -1
                Else
                    Exit For
                End If
            Next
        End If

        ' Builds a JavaScript array literal of HTML-encoded tooltips separated by commas; the
        ' trailing comma is then removed.
        Dim tooltipItems As New System.Text.StringBuilder
        If tooltips IsNot Nothing Then
            For Each tt As String In tooltips
                tooltipItems.AppendFormat("""{0}"",", Page.Server.HtmlEncode(tt))
            Next
            If tooltipItems.Length > 0 Then
                tooltipItems.Remove(tooltipItems.Length - 1, 1)
            End If
        End If
        ' Publishes page count, tooltips and the client callback name as globals prefixed with
        ' ClientID, so multiple pagers on one page keep separate values.
        writer.WriteLine("<script>var {0}$pagerPageCount = {1}; var {0}$tooltipsArr = [{2}]; var {0}$callJS = '{3}'</script>", Me.ClientID, PageCount, tooltipItems, m_clientPageChanged)

        ' If reading the request's user agent throws, the value stays "MSIE", so the IE hover rule
        ' below is emitted.
        Dim ua As String = "MSIE"
        Try
            ua = Page.Request.UserAgent
        Catch
        End Try

        ' The {2} placeholder is concatenated into the format string on the hover line, so it is
        ' filled with the hover back color there. For other browsers only the span rule carries
        ' the hover background.
        Dim hoverStyle As String = If(ua IsNot Nothing AndAlso ua.IndexOf("MSIE") <> -1, "background-color:{2};", "")

        writer.WriteLine("<style type=""text/css"">")
        ' Every class name carries ClientID so styles from different pager instances do not
        ' collide. Colors left as Nothing format as empty values.
        writer.WriteLine("a.pagerLink_{0} {{ color:{1}; text-decoration:none; font-size:{3}; }}", Me.ClientID, m_pageLinkForeColor, m_pageLinkBackColor, m_fontSize)
        writer.WriteLine("a.pagerLink_{0} span {{ background-color:{1}; }}", Me.ClientID, m_pageLinkBackColor)
        writer.WriteLine("a.pagerLink_{0}:hover {{ color:{1}; " & hoverStyle & "}}", Me.ClientID, m_pageLinkHoverForeColor, m_pageLinkHoverBackColor)
        writer.WriteLine("a.pagerLink_{0}:hover span {{ background-color:{1}; }}", Me.ClientID, m_pageLinkHoverBackColor)
        writer.WriteLine("a.pagerLinkSel_{0} {{ color:{1}; text-decoration:none; font-weight:bold; font-size:{3}; }}", Me.ClientID, m_pageLinkSelectedForeColor, m_pageLinkSelectedBackColor, m_fontSize)
        writer.WriteLine("a.pagerLinkSel_{0} span {{ background-color:{1}; }}", Me.ClientID, m_pageLinkSelectedBackColor)
        writer.WriteLine("span.pagerPageNo_{0} {{ height:1; cursor:hand; padding:{1}px; margin-left:2px; margin-right:2px; border:{2}px solid {3}; font-size:{4}; }}", Me.ClientID, m_pageNumberBoxPadding, m_pageNumberBoxBorderWidth, m_pageNumberBoxBorderColor, m_fontSize)
        writer.WriteLine("span.pagerLinkSel_{0} {{ color:{1}; text-decoration:none; font-weight:bold; font-size:{3}; }}", Me.ClientID, m_pageLinkSelectedForeColor, m_pageLinkSelectedBackColor, m_fontSize)
        writer.WriteLine("span.pagerLink_{0} {{height:1; padding:{1}px; margin-left:2px; margin-right:2px; border:{2}px solid {3}; color:{4}; text-decoration:none; font-size:{5}; }}", Me.ClientID, m_pageNumberBoxPadding, m_pageNumberBoxBorderWidth, m_pageNumberBoxBorderColor, m_pageLinkForeColor, m_fontSize)
        writer.WriteLine("</style>")

        writer.WriteLine("<table border=0 cellpadding=0 cellspacing=0 style=""" & m_mainTableStyle & """><tr>")

        ' On page 1 the previous link targets page 1 itself. The title index m_currentPage-2 is
        ' the zero-based index of the previous page, and a negative index gives an empty title.
        If m_outputNextPrevLinks Then
            writer.Write("<td nowrap><nobr>")
            If m_enablePager Then
                If m_currentPage > 1 Then
                    writer.Write("<a href=""javascript:MyDataPagerSelectPage('{0}', '{1}')"" class=pagerLink_{0} title=""{2}"">&#171; 上一頁</a> &nbsp;", Me.ClientID, m_currentPage - 1, getTooltipText(m_currentPage - 2))

                Else
                    writer.Write("<a href=""javascript:MyDataPagerSelectPage('{0}', '{1}')"" class=pagerLink_{0} title=""{2}"">&#171; 上一頁</a> &nbsp;", Me.ClientID, 1, getTooltipText(m_currentPage - 2))

                End If
            Else
                If m_currentPage > 1 Then
                    writer.Write("<span class=pagerLink_{0} title=""{2}"">&#171; 上一頁</span> &nbsp;", Me.ClientID, m_currentPage - 1, getTooltipText(m_currentPage - 2))

                Else
                    writer.Write("<span class=pagerLink_{0} title=""{2}"">&#171; 上一頁</span> &nbsp;", Me.ClientID, 1, getTooltipText(m_currentPage - 2))

                End If
            End If

            writer.WriteLine("</nobr></td>")
        End If

        writer.Write("<td align=center style='padding:3 0 3 0'>")
        ' A window that does not start at page 1 gets a separate link to page 1, and an ellipsis
        ' only when pages are skipped, i.e. when the window does not start at 2.
        If pager.Length > 0 AndAlso pager(0) <> 1 Then
            If m_outputFirstAndLastLinks Then
                If (m_enablePager) Then
                    writer.Write("<a href=""javascript:MyDataPagerSelectPage('{0}', '{1}')"" class={2}_{0} title=""{3}""><span class=pagerPageNo_{0}>{1}</span></a>", Me.ClientID, 1, If(1 = m_currentPage, "pagerLinkSel", "pagerLink"), getTooltipText(0))
                Else
                    writer.Write("<span class=pagerPageNo_{0}>{1}</span>", Me.ClientID, 1, If(1 = m_currentPage, "pagerLinkSel", "pagerLink"), getTooltipText(0))
                End If
            End If
            If pager(0) <> 2 Then
                If m_enablePager Then
                    ' The ellipsis sets the global MyDataPagerID before calling showPager, so the
                    ' script knows which pager instance was clicked.
                    writer.Write("<a href=# onclick=""MyDataPagerID='{0}';showPager(this);return false"" class=pagerLink_{0} style='position:relative;background-color:transparent;'>{1}</a>", Me.ClientID, m_ellipsisText)
                Else
                    writer.Write(m_ellipsisText)
                End If
            End If

        End If
        For i = 0 To pager.Length - 1
            If pager(i) = -1 Then
                Exit For
            End If
            If m_enablePager Then
                ' The line break is written inside the closing "</a" tag and ">" follows
                ' separately, so no whitespace text appears between adjacent number links; only
                ' the show-all mode adds an explicit space.
                writer.WriteLine("<a href=""javascript:MyDataPagerSelectPage('{0}', '{1}')"" class={2}_{0} title=""{3}""><span class=pagerPageNo_{0}>{1}</span></a", Me.ClientID, pager(i), If(pager(i) = m_currentPage, "pagerLinkSel", "pagerLink"), getTooltipText(pager(i) - 1))
                writer.Write(">")
            Else
                writer.WriteLine("<span class=pagerPageNo_{0}>{1}</span>", Me.ClientID, pager(i), If(pager(i) = m_currentPage, "pagerLinkSel", "pagerLink"), getTooltipText(pager(i) - 1))
            End If

            If Display = -1 Then
                writer.Write(" ")
            End If
        Next

        ' Mirrors the leading block: when the window ends before the last page, an ellipsis is
        ' added if pages are skipped, then an optional link to the last page. A trailing -1 means
        ' the window already reaches PageCount.
        If pager(pager.Length - 1) <> -1 AndAlso pager(pager.Length - 1) <> PageCount Then
            If pager(pager.Length - 1) <> PageCount - 1 Then
                If m_enablePager Then
                    writer.Write("<a href=#o onclick=""MyDataPagerID='{0}';showPager(this);return false"" class=pagerLink_{0} style='position:relative;background-color:transparent;'>{1}</a>", Me.ClientID, m_ellipsisText)
                Else
                    writer.Write(m_ellipsisText)
                End If
            End If

            If m_outputFirstAndLastLinks Then
                If m_enablePager Then
                    writer.Write("<a href=""javascript:MyDataPagerSelectPage('{0}', '{1}')"" class={2}_{0} title=""{3}""><span class=pagerPageNo_{0}>{1}</span></a>", Me.ClientID, PageCount, If(PageCount = m_currentPage, "pagerLinkSel", "pagerLink"), getTooltipText(PageCount - 1))
                Else
                    writer.Write("<span class=pagerPageNo_{0}>{1}</span>", Me.ClientID, PageCount, If(PageCount = m_currentPage, "pagerLinkSel", "pagerLink"), getTooltipText(PageCount - 1))
                End If
            End If
        End If

        writer.WriteLine("</td>")

        ' On the last page the next link targets PageCount itself. The title index m_currentPage
        ' is the zero-based index of the following page, and an out-of-range index gives an empty
        ' title.
        If m_outputNextPrevLinks Then
            writer.Write("<td nowrap align=right><nobr>")
            If m_enablePager Then
                If m_currentPage < PageCount Then
                    writer.Write("&nbsp; <a href=""javascript:MyDataPagerSelectPage('{0}', '{1}')"" class=pagerLink_{0} title=""{2}"">下一頁 &#187;</a>", Me.ClientID, m_currentPage + 1, getTooltipText(m_currentPage))

                Else
                    writer.Write("&nbsp; <a href=""javascript:MyDataPagerSelectPage('{0}', '{1}')"" class=pagerLink_{0} title=""{2}"">下一頁 &#187;</a>", Me.ClientID, PageCount, getTooltipText(m_currentPage))

                End If
            Else
                If m_currentPage < PageCount Then
                    writer.Write("&nbsp; <span class=pagerLink_{0} title=""{2}"">下一頁 &#187;</span>", Me.ClientID, m_currentPage + 1, getTooltipText(m_currentPage))

                Else
                    writer.Write("&nbsp; <span class=pagerLink_{0} title=""{2}"">下一頁 &#187;</span>", Me.ClientID, PageCount, getTooltipText(m_currentPage))

                End If
            End If

            writer.WriteLine("</nobr></td>")
        End If

        ' Accepts only key codes 48 to 57, the digit keys; any other key press is cancelled.
        Dim keyFilterScript As String = "if(event.keyCode >= 48 && event.keyCode <= 57){return true;}else{event.keyCode = 0; return false;}"
        writer.Write("<td nowrap align=right><nobr>&nbsp;&nbsp;│&nbsp;&nbsp;</nobr></td>")
        writer.Write("<td nowrap align=right><nobr>")
        ' The input's name and id are both derived from this control's IDs, so each pager's go-to
        ' box is distinct.
        writer.WriteLine("<input type=" & ControlChars.Quote & "text" & ControlChars.Quote & " name=" & ControlChars.Quote & "txt_" + UniqueID + "_MovePageNo" & ControlChars.Quote & " id=" & ControlChars.Quote & "txt_" + ClientID + "_MovePageNo" & ControlChars.Quote & " style=" & ControlChars.Quote & "width:30px" & ControlChars.Quote & " onkeypress=" & ControlChars.Quote & keyFilterScript & ControlChars.Quote & ">")
        writer.WriteLine("</nobr></td>")
        writer.Write("<td nowrap align=right><nobr>")
        If m_enablePager Then
            ' The {1} argument is inserted unquoted, so the script expression reading the text box
            ' value is evaluated when the link is clicked, not at render time.
            writer.Write("<a href=""javascript:MyDataPagerSelectPage('{0}', {1})"" class=pagerLink_{0} title=""{2}"">移至該頁</a> &nbsp;", Me.ClientID, "document.getElementById('txt_" + ClientID + "_MovePageNo').value ", getTooltipText(m_currentPage - 2))
        Else
            writer.Write("<span class=pagerLink_{0} title=""{2}"">移至該頁</span> &nbsp;", Me.ClientID, "document.getElementById('txt_" + ClientID + "_MovePageNo').value ", getTooltipText(m_currentPage - 2))
        End If

        writer.WriteLine("</nobr></td>")
        writer.Write("<td nowrap align=right><nobr>")

        ' The "#,0" format groups thousands, e.g. 12345 renders as 12,345.
        writer.Write("│<span style=""font-size:8pt"">共&nbsp;" & Format(m_DataQty, "#,0") & "&nbsp;筆資料</span> &nbsp;")
        writer.WriteLine("</nobr></td>")

        writer.WriteLine("</tr></table>")

        ' The hidden field is named UniqueID, which is the key the framework passes to
        ' LoadPostData, so a value posted in this field becomes the requested page number.
        writer.WriteLine("<input type=" & ControlChars.Quote & "hidden" & ControlChars.Quote & " name=" & ControlChars.Quote & "{0}" & ControlChars.Quote & " id=" & ControlChars.Quote & "hdn{1}" & ControlChars.Quote & ">", UniqueID, ClientID)
    End Sub

    ''' <summary>
    ''' Restores the page from ViewState, then overrides it with a posted whole number. It returns
    ''' true only in that case, so PageChanged fires even when the posted page equals the current
    ''' one. An empty, non-numeric or too long posted value changes nothing.
    ''' </summary>
    Public Overridable Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As System.Collections.Specialized.NameValueCollection) As Boolean Implements System.Web.UI.IPostBackDataHandler.LoadPostData
        ' ViewState is already loaded when postback data is processed, so this recovers the page
        ' shown on the previous request before any posted value is applied.
        If Me.ViewState(Me.ClientID & "_CurrentPage") IsNot Nothing Then
            m_currentPage = Convert.ToInt32(Me.ViewState(Me.ClientID & "_CurrentPage"))

        End If
        Dim postedPage As Integer
        Dim fireChangeEvent As Boolean = Integer.TryParse(postCollection(postDataKey), postedPage)
        If fireChangeEvent Then
            ' Goes through the setter, which stores the raw number in ViewState; the range clamp
            ' applies on the next read of CurrentPage.
            CurrentPage = postedPage
        End If
        Return fireChangeEvent
    End Function

    ''' <summary>
    ''' Called by the framework only after LoadPostData returned True for this request.
    ''' </summary>
    Public Overridable Sub RaisePostDataChangedEvent() Implements System.Web.UI.IPostBackDataHandler.RaisePostDataChangedEvent
        OnPageChanged(EventArgs.Empty)
    End Sub

    Protected Overridable Sub OnPageChanged(ByVal e As EventArgs)
        RaiseEvent PageChanged(Me, e)
    End Sub
    ''' <summary>
    ''' Must be called after PageCount is final, because the array is sized to PageCount. A shorter
    ''' input leaves the remaining entries Nothing, and a longer one makes Array.Copy throw because
    ''' the destination is too small.
    ''' </summary>
    Public Sub SetTooltips(ByVal tooltips() As String)
        ReDim Me.tooltips(0 To PageCount - 1)
        Array.Copy(tooltips, 0, Me.tooltips, 0, tooltips.Length)
    End Sub
    ''' <summary>
    ''' Takes a zero-based page index. Out-of-range indexes, including the negative ones used on
    ''' page 1, return an empty string; valid entries are HTML-encoded for use in title attributes.
    ''' </summary>
    Private Function getTooltipText(ByVal index As Integer) As String
        If tooltips Is Nothing OrElse index < 0 OrElse index >= tooltips.Length Then
            Return ""
        End If
        Return Page.Server.HtmlEncode(tooltips(index))
    End Function
    ''' <summary>
    ''' Copies settings through the public properties, so setter side effects apply to the new
    ''' control.
    ''' </summary>
    Function Clone() As Object Implements System.ICloneable.Clone
        Dim o As New MyDataPager()
        o.Display = m_display
        ' This copied PageCount is recomputed right away by the PageSize and DataQty setters on
        ' the next two lines; it ends up as the ceiling of DataQty over PageSize, or 1 when either
        ' is zero or less.
        o.PageCount = m_pageCount
        o.PageSize = m_pageSize
        o.DataQty = m_DataQty
        ' The setter also writes ViewState on the clone under the clone's own ClientID.
        o.CurrentPage = m_currentPage
        o.ScriptPath = m_scriptPath
        o.MainTableStyle = m_mainTableStyle
        o.OutputNextPrevLinks = m_outputNextPrevLinks
        o.NavigatePreviousText = m_navigatePreviousText
        o.NavigateNextText = m_navigateNextText
        o.OutputFirstAndLastLinks = m_outputFirstAndLastLinks
        o.EnablePager = m_enablePager
        o.FontSize = m_fontSize
        o.PageLinkForeColor = m_pageLinkForeColor
        o.PageLinkBackColor = m_pageLinkBackColor
        o.PageLinkHoverForeColor = m_pageLinkHoverForeColor
        o.PageLinkHoverBackColor = m_pageLinkHoverBackColor
        o.PageLinkSelectedForeColor = m_pageLinkSelectedForeColor
        o.PageLinkSelectedBackColor = m_pageLinkSelectedBackColor
        o.PageNumberBoxPadding = m_pageNumberBoxPadding
        o.PageNumberBoxBorderWidth = m_pageNumberBoxBorderWidth
        o.PageNumberBoxBorderColor = m_pageNumberBoxBorderColor
        o.EllipsisText = m_ellipsisText
        o.DisabledNextPrevStyle = m_disabledNextPrevStyle
        o.ClientPageChanged = m_clientPageChanged
        ' Assigns the array reference, so the clone and this control share one tooltip array until
        ' SetTooltips replaces it on either.
        o.tooltips = tooltips
        Return o
    End Function
End Class
End Namespace
