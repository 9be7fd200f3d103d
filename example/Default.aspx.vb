''' <summary>
''' Code-behind of Default.aspx: one pager over 95 records, a tooltip for each page, and a label
''' that shows the chosen page and its records when PageChanged is raised.
''' </summary>
Public Class DefaultPage
    Inherits System.Web.UI.Page

    Protected Pager1 As MyDataPager.MyDataPager
    Protected Result As System.Web.UI.WebControls.Label

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        AddHandler Pager1.PageChanged, AddressOf Pager1_PageChanged
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Tooltips are kept in neither state bag, so they are set on every request.
        Dim titles(Pager1.PageCount - 1) As String
        For i As Integer = 0 To titles.Length - 1
            titles(i) = String.Format("Records {0} to {1}", i * Pager1.PageSize + 1, Math.Min((i + 1) * Pager1.PageSize, Pager1.DataQty))
        Next
        Pager1.SetTooltips(titles)
    End Sub

    Private Sub Pager1_PageChanged(ByVal sender As Object, ByVal e As EventArgs)
        Result.Text = String.Format("Page {0}: records {1} to {2}", Pager1.CurrentPage, Pager1.SDataNo, Pager1.EDataNo)
    End Sub
End Class
