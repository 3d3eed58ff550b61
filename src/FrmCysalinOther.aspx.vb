' Code-behind for an ASP.NET page that declares only the page's server controls and its
' per-request state, with no logic of its own. The controls are declared WithEvents so that
' Handles clauses can attach to their events. The remaining fields hold defaults and switches,
' mostly as "0"/"1" strings. They also hold slots for user controls, with a typed reference paired
' with a plain Object holder for each. Every field is set again each time the page instance is
' built, so a value survives a postback only if it is stored somewhere else.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports ComponentArt.Web.UI
Imports DB.ActFun.DAT
Imports Sys.Web.UI


Partial Class FrmCysalinOther
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' WithEvents lets event handlers bind to these controls through Handles clauses, and Protected
    ''' keeps them reachable from the page's markup.
    ''' </summary>
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents TablePass As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents LBPassDate As System.Web.UI.WebControls.Label
    Protected WithEvents TBAcmPassDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents divdatamsg As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents LBDataMsg As System.Web.UI.WebControls.Label
    Protected WithEvents TBOtherUnitFlag As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents CBAcmUnitPassFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBSecrearyFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAccPassFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAllowanceFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBSeparateFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBEPayment As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBDocFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAutoTempPay As System.Web.UI.WebControls.CheckBox '自動暫付
    Protected WithEvents CBAddVisa As System.Web.UI.WebControls.CheckBox '自動增加案件/增補
    Protected WithEvents PlaceHolder1 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents PlaceHolder2 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents PlaceHolder9 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents BtnPayDtlData As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents TBPayDtlData As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label

    Protected WithEvents BtnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents BtnEdit As System.Web.UI.WebControls.Button
    Protected WithEvents BtnDelete As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSave As System.Web.UI.WebControls.Button
    Protected WithEvents BtnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSearch As System.Web.UI.WebControls.Button
    Protected WithEvents BtnPrint1 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents DDLReport As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBSearchSql As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBFindSql As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBOrderTxt As System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents TBModFlag As System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents LBRecordCnt As System.Web.UI.WebControls.Label

    Protected WithEvents DDLSortMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortAccPassFlag As System.Web.UI.WebControls.DropDownList


    ''' <summary>
    ''' These instance fields start at 0 on every request, because ASP.NET builds a new page object
    ''' for each one.
    ''' </summary>
    Dim intDefYear As Integer
    Dim intDefMonth As Integer

    Dim BindFlag As Boolean = False
    ''' <summary>
    ''' Public makes these two readable from inline expressions in the markup, and both start as
    ''' Nothing.
    ''' </summary>
    Public strDefKidNum, strModFlag As String
    Dim intAddAcmNo As Integer
    Dim intAddAcmYear As Integer

    ''' <summary>
    ''' In VB one trailing As String types every name in the list, so all of these are Strings that
    ''' start as Nothing, and Nothing = "" is True under VB's = operator.
    ''' </summary>
    Dim strDefUserNo, strDefUserName, strDefUserLevel, strDefDepNo, strDefDepName, strDefRankNo, strDefTeamNo, strDefTeamName As String
    Dim strLoginDepNo, strLoginUserName, strLoginUserNo, strLoginDepName As String

    ''' <summary>
    ''' Each typed slot is paired with a holder that starts as a fresh Object, never Nothing; slots
    ''' 5, 7, 8 and 9 are typed Object, so calls through them are late bound.
    ''' </summary>
    Dim objCtrl1 As AppCtrls.UCOtherMain
    Dim objTmpCtrl1 As Object = New Object
    Dim objCtrl2 As AppCtrls.UCOtherVisa
    Dim objTmpCtrl2 As Object = New Object

    Dim objCtrl3 As AppCtrls.UCActMainProd
    Dim objTmpCtrl3 As Object = New Object
    Dim objCtrl4 As AppCtrls.UCProdApply
    Dim objTmpCtrl4 As Object = New Object
    Dim objCtrl5 As Object '案件費用明細
    Dim objTmpCtrl5 As Object = New Object
    Dim objCtrl6 As AppCtrls.UCPayName
    Dim objTmpCtrl6 As Object = New Object
    Dim objCtrl7 As Object
    Dim objTmpCtrl7 As Object = New Object
    Dim objCtrl8 As Object
    Dim objTmpCtrl8 As Object = New Object
    Dim objCtrl9 As Object
    Dim objTmpCtrl9 As Object = New Object

    Public strShowFlag As String
    ''' <summary>
    ''' The value is an inline CSS style that starts hidden.
    ''' </summary>
    Public strShowFlagByAcmKidNum As String = "display:none" ''以案件編號來顯示
    Dim strShowPassFlag As String
    Dim intHisListFlag As Integer
    Dim strLoadAddMe As String = ""
    ''' <summary>
    ''' These switches are compared as strings, so "1" and 1 are not interchangeable when they are
    ''' tested.
    ''' </summary>
    Dim strAllowAdd As String = "1" ''是否允許新增資料
    Dim strShowNotUnitPass As String = "0" '' 是否顯示未單位主管面=>否-已主管審核單位已通過/否-還主管審核=>(否/是)
    Dim strLoadSortDepFlag As String = "0" '' 是否在一開始時就外帶欄位,一進頁面時會比較慢,因為會有很多重複判斷

    ''' <summary>
    ''' Appending "" turns a missing setting into "", and Val("") gives 0, so the flag reads "0".
    ''' Val keeps only the leading number, so "1" gives "1" and "2x" gives "2".
    ''' </summary>
    Dim strSentFlag As String = Val(ConfigurationManager.AppSettings("SentVisaDataToAccSys") & "").ToString '判斷是否與生管系統連線

    Dim intUnitYear As Integer
    Dim strUnitKey As String
    ''' <summary>
    ''' The amount starts at 0 and is a Double, so it carries binary floating-point rounding.
    ''' </summary>
    Dim dblUnitMoney As Double = 0
    Dim strAcmWordNum As String
    Public strPassFrameSrc As String
    Dim strCateGrpFlag As String = "" ''CateGrpNo 的類別 03或空字串
    ''' <summary>
    ''' Unlike the other switches, this stage defaults to "3" rather than "0".
    ''' </summary>
    Dim strSortPassStage As String = "3"


    Dim strAtkCode As String = ""
    Dim strAtkCodeForTmpPay As String = ""

    Dim strMenuID As String

    ''' <summary>
    ''' Both numbers default to 0 until they are assigned.
    ''' </summary>
    Dim intUsrNo As Integer = 0
    Dim intUsePowerNo As Integer = 0

    ''' <summary>
    ''' The value "0" is the default for this switch.
    ''' </summary>
    Dim strAutoPassByModify As String = "0"
    Dim strEnableMarkDate As String '主管先開放給他們所能看的分案日期(PayDate)
    Dim strEnableWorkUserName As String '主管還不能看到實際承辦人時,所以主管只知只別的同單位相關工作人員能分案
    Dim strLockDate As String


    Dim strDefAcvPrePayFlag As String = ""

    Dim strShowFundAccDetailNo As String = "" ''外帶顯示特定帳號的ACC資料, ex:2|3 (2,3分別代表AcvFundAccALLNo的账号流水号)

    ''' <summary>
    ''' No initializer is given, so the flag is Nothing until it is assigned.
    ''' </summary>
    Dim strchkPowerFlag As String

End Class
