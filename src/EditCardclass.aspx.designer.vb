Option Strict On
Option Explicit On


Partial Public Class EditCardclass

    '''<summary>
    '''form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''tbxkm 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents tbxkm As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''NumberBoxsj 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents NumberBoxsj As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxds 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents TextBoxds As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxjbcs 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents TextBoxjbcs As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxzksj 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents TextBoxzksj As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxzkr 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents TextBoxzkr As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DropDownListrj 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents DropDownListrj As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TextBoxfjsx 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents TextBoxfjsx As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxbz 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents TextBoxbz As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''RadioButtonListfk 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents RadioButtonListfk As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''ButtonServe 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改此文件需要将该声明更改为 Protected 声明。
    '''</remarks>
    Protected WithEvents ButtonServe As Global.System.Web.UI.WebControls.Button
End Class
