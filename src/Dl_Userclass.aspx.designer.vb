Option Strict On
Option Explicit On


Partial Public Class Dl_Userclass

    '''<summary>
    '''Head1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''form1 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''DropDownListqjcz 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents DropDownListqjcz As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Buttonzxqj 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents Buttonzxqj As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''DropDownListrj 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents DropDownListrj As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DropDownList2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents DropDownList2 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ttbSearch 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents ttbSearch As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ButtonttbSearch 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents ButtonttbSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''rptList 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents rptList As Global.System.Web.UI.WebControls.Repeater

    '''<summary>
    '''CheckBoxpl2 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents CheckBoxpl2 As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''DropDownListxzcz 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents DropDownListxzcz As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TextBoxshuzhi 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents TextBoxshuzhi As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Buttonzhix 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents Buttonzhix As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''LinkButtonFirst 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents LinkButtonFirst As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''LinkButtonUp 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents LinkButtonUp As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''LinkButtonDown 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents LinkButtonDown As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''LinkButtonTail 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents LinkButtonTail As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''LabelNowAllPage 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents LabelNowAllPage As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''LabelAllRs 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents LabelAllRs As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''LabelPageSize 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents LabelPageSize As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TextBoxGoTo 控件。
    '''</summary>
    '''<remarks>
    '''自动生成。
    '''修改它可能导致行为不正确。
    '''如果重新生成代码，则将丢失所做的更改。
    '''可以通过更改代码隐藏文件中的声明设置完成修改。
    '''同样也可以修改类到关联设计器文件的基类 (Base Class)。
    '''通过将设计器文件移动或更改其文件路径不再修改继承指令。
    '''</remarks>
    Protected WithEvents TextBoxGoTo As Global.System.Web.UI.WebControls.TextBox
End Class
