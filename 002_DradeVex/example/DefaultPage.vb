Imports System.Web
Imports System.Web.UI.WebControls

' Code-behind of Default.aspx: the host's part, a Search button and two labels.
Public Class DefaultPage
    Inherits System.Web.UI.Page

    Protected WithEvents search1 As DradeVex.SearchControl
    Protected WithEvents btnSearch As Button
    Protected lblWhere As Label
    Protected lblChanged As Label

    ''' <summary>
    ''' Runs on the postback in which the Search button was clicked. The clause holds quotes, so it
    ''' is HTML-encoded before going into the label; the tests expect them as &amp;#39;.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.Click
        lblWhere.Text = HttpUtility.HtmlEncode(search1.getWhereClause())
    End Sub

    ''' <summary>
    ''' Raised on postback when the typed text differs from the previous text. The label echoes that
    ''' text, also encoded.
    ''' </summary>
    Private Sub search1_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles search1.TextChanged
        lblChanged.Text = HttpUtility.HtmlEncode(search1.Text)
    End Sub
End Class
