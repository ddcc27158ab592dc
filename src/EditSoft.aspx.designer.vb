Option Strict On
Option Explicit On


Partial Public Class EditSoft

    '''<summary>
    '''Head1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TextBoxr_mc 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxr_mc As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxr_zssj 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxr_zssj As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxr_sbm 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxr_sbm As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxr_tgtime1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxr_tgtime1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxr_bb 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxr_bb As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxr_tgtime2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxr_tgtime2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TextBoxr_sszz 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxr_sszz As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DropDownListr_zt 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents DropDownListr_zt As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TextBoxr_sy 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxr_sy As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DropDownListr_zcms 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents DropDownListr_zcms As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TextBoxr_sysj 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxr_sysj As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DropDownListr_bdms 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents DropDownListr_bdms As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TextBoxr_zbksj 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxr_zbksj As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DropDownListr_jbms 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents DropDownListr_jbms As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TextBoxr_gg 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxr_gg As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DropDownListr_xyzt 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents DropDownListr_xyzt As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TextBoxr_gxdz 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxr_gxdz As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''RadioButtonListr_gxfs 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents RadioButtonListr_gxfs As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''TextBoxr_xytz 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxr_xytz As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''RadioButtonListr_szby 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents RadioButtonListr_szby As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''TextBoxr_jtsj 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents TextBoxr_jtsj As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''RadioButtonListduo 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents RadioButtonListduo As Global.System.Web.UI.WebControls.RadioButtonList

    '''<summary>
    '''ButtonServe 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要进行修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Protected WithEvents ButtonServe As Global.System.Web.UI.WebControls.Button
End Class
