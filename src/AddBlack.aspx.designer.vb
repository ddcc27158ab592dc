Option Strict On
Option Explicit On


Partial Public Class AddBlack

    '''<summary>
    '''Head1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''DropDownListrj 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents DropDownListrj As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TextBoxzh 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents TextBoxzh As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxjqm 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents TextBoxjqm As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxip 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents TextBoxip As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxbz 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents TextBoxbz As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ButtonServe 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents ButtonServe As Global.System.Web.UI.WebControls.Button
End Class
