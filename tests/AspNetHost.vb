''' <summary>
''' Runs test code in an ASP.NET application domain, where pages can be made and served: a page
''' whose form holds one pager (ID "pager1") is served for a GET, or posted back.
''' </summary>
Public Class AspNetHost
    Inherits MarshalByRefObject

    Private Shared host As AspNetHost

    ''' <summary>Calls the named Shared function of a test class in the ASP.NET domain.</summary>
    Public Shared Function Run(ByVal type As Type, ByVal name As String) As Object
        If host Is Nothing Then
            ' Tests run from a shadow copy: CodeBase, not Location, names the real output folder.
            Dim output As String = Path.GetDirectoryName(New Uri(GetType(AspNetHost).Assembly.CodeBase).LocalPath)
            Dim root As String = Path.Combine(Path.GetTempPath(), "MyDataPagerTests" & Process.GetCurrentProcess().Id)
            Directory.CreateDirectory(Path.Combine(root, "bin"))
            For Each dll As String In Directory.GetFiles(output, "*.dll")
                File.Copy(dll, Path.Combine(root, "bin", Path.GetFileName(dll)), True)
            Next
            host = CType(Hosting.ApplicationHost.CreateApplicationHost(GetType(AspNetHost), "/", root), AspNetHost)
        End If
        Return host.Invoke(type.FullName, name)
    End Function

    Public Function Invoke(ByVal typeName As String, ByVal name As String) As Object
        Try
            Return GetType(AspNetHost).Assembly.GetType(typeName).GetMethod(name).Invoke(Nothing, Nothing)
        Catch e As Exception
            ' Not every ASP.NET exception crosses application domains, so its text is sent instead.
            Throw New Exception(e.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Serves one request of a page whose form holds the pager that make returns, and gives back
    ''' the page's HTML. A form body makes the request a postback.
    ''' </summary>
    Public Shared Function Serve(ByVal make As Func(Of Page, MyDataPager.MyDataPager), Optional ByVal body As String = Nothing) As String
        Dim page As New Page()
        AddHandler page.Init, Sub()
                                  Dim form As New HtmlControls.HtmlForm()
                                  page.Controls.Add(form)
                                  Dim pager As MyDataPager.MyDataPager = make(page)
                                  pager.ID = "pager1"
                                  form.Controls.Add(pager)
                              End Sub
        Dim html As New StringWriter()
        HttpContext.Current = New HttpContext(New Request(body, html))
        page.ProcessRequest(HttpContext.Current)
        HttpContext.Current.Response.Flush()
        Return html.ToString()
    End Function

    ''' <summary>
    ''' Serves the page, then posts each value back in turn as the pager's hidden field, with the
    ''' view state of the response before it, as a browser does. Returns the last response.
    ''' </summary>
    Public Shared Function PostBack(ByVal make As Func(Of Page, MyDataPager.MyDataPager), ByVal ParamArray values() As String) As String
        Dim html As String = Serve(make)
        For Each value As String In values
            Dim state As String = Text.RegularExpressions.Regex.Match(html, "id=""__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value
            html = Serve(make, "__VIEWSTATE=" & HttpUtility.UrlEncode(state) & "&pager1=" & HttpUtility.UrlEncode(value))
        Next
        Return html
    End Function

    Private Class Request
        Inherits Hosting.SimpleWorkerRequest

        Private ReadOnly body() As Byte

        Public Sub New(ByVal body As String, ByVal output As TextWriter)
            MyBase.New("Default.aspx", "", output)
            If body IsNot Nothing Then Me.body = Text.Encoding.UTF8.GetBytes(body)
        End Sub

        Public Overrides Function GetHttpVerbName() As String
            Return If(body Is Nothing, "GET", "POST")
        End Function

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            If body IsNot Nothing AndAlso index = HeaderContentType Then Return "application/x-www-form-urlencoded"
            If body IsNot Nothing AndAlso index = HeaderContentLength Then Return body.Length.ToString()
            If index = HeaderUserAgent Then Return "Mozilla/5.0 (X11; Linux x86_64)"
            Return MyBase.GetKnownRequestHeader(index)
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return body
        End Function

        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function
    End Class
End Class
