Partial Public Class FrmCaseBid

    '''<summary>
    '''Head1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''CBSeparateFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBSeparateFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBDocFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBDocFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBAllowanceFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBAllowanceFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBSecrearyFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBSecrearyFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBAccPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBAccPassFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''TBAcmWordNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmWordNum As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBWordSubNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBWordSubNum As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcmMarkDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmMarkDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcmMoney 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmMoney As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''PlaceHolder1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents PlaceHolder1 As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''PlaceHolder3 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents PlaceHolder3 As Global.System.Web.UI.WebControls.PlaceHolder

    '''<summary>
    '''BtnAdd 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnAdd As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnEdit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnEdit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnDelete 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnCancel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSearch 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnPrint1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnPrint1 As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''TBSearchSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBSearchSql As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBFindSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBFindSql As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''TBOrderTxt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBOrderTxt As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''TBModFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBModFlag As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''LBRecordCnt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents LBRecordCnt As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DDLSortMonth 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLSortMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLSortDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLSortDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLSortPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLSortPassFlag As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''UCDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生。
    '''修改此項，請將宣告從設計工具檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCDate As Global.ComponentArt.Web.UI.Calendar
End Class
