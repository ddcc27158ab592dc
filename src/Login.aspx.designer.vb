Partial Public Class Login
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents TextBoxzh As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents TextBoxmm As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Buttondl As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Labelts As Global.System.Web.UI.WebControls.Label
End Class
