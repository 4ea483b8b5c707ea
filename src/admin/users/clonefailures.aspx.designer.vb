Partial Public Class admin_users_clonefailures

    Protected WithEvents litHead As Global.System.Web.UI.WebControls.Literal

    Protected WithEvents labelFailures As Global.System.Web.UI.WebControls.Label

    Protected WithEvents labelSuccesses As Global.System.Web.UI.WebControls.Label

    Protected WithEvents repeaterImportErrors As Global.System.Web.UI.WebControls.Repeater
End Class
