Option Strict On
Option Explicit On

Partial Public Class EditManager

    '''<summary>
    '''Head1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    ''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    ''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TextBoxzh 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    ''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxzh As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxmm 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    ''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxmm As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxdj 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    ''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxdj As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxyue 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    ''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxyue As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxyxf 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    ''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxyxf As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxsjdl 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    ''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxsjdl As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxbz 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    ''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxbz As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''RadioButtonListlx 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    ''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents RadioButtonListlx As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''RadioButtonListzt 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    ''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents RadioButtonListzt As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''RadioButtonListzd 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    ''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents RadioButtonListzd As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''ButtonServe 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    ''' 若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents ButtonServe As Global.System.Web.UI.WebControls.Button
End Class
