Imports Passwordstate

Partial Class admin_users_clonefailures
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Turns away users without an account before anything is shown.
        QuerySessionStatus(Page.Request.Url.AbsolutePath)
        litHead.Text = Environment.NewLine & ReturnCSSStyling()
        ' The counts come straight from the query string, so they are HTML-encoded before display.
        labelFailures.Text = Server.HtmlEncode(Request.QueryString("failures"))
        labelSuccesses.Text = Server.HtmlEncode(Request.QueryString("successes"))
        ' Shows the session user's stored import errors in id order.
        repeaterImportErrors.DataSource = QueryImportErrors()
        repeaterImportErrors.DataBind()
    End Sub

End Class
