Partial Public Class admin_users_clonesuccess

    Protected WithEvents litHead As Global.System.Web.UI.WebControls.Literal

    Protected WithEvents labelSuccesses As Global.System.Web.UI.WebControls.Label
End Class
