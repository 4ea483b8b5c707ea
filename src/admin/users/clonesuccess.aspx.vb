Imports Passwordstate

Partial Class admin_users_clonesuccess
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Users without an account are turned away first.
        QuerySessionStatus(Page.Request.Url.AbsolutePath)
        litHead.Text = Environment.NewLine & ReturnCSSStyling()
        ' The count is taken from the query string as given and HTML-encoded.
        labelSuccesses.Text = Server.HtmlEncode(Request.QueryString("successes"))
    End Sub

End Class
