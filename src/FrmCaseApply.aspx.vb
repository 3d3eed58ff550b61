' Declares the server controls and page-scoped state of an ASP.NET page class, with initial values
' for the state fields and an empty public constructor. Option Strict Off lets the members
' declared As Object be called through late binding.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ComponentArt.Web.UI
Imports System.Web.Configuration
Imports Sys.BusinessLayer.Info

Partial Class FrmCaseApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Protected WithEvents fields let ASP.NET assign each markup control to the field with the
    ''' matching ID, and let handlers attach to its events through Handles clauses.
    ''' </summary>
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents TablePass As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents LBPassDate As System.Web.UI.WebControls.Label
    Protected WithEvents TBAcmPassDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents CBAcmUnitPassFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBSecrearyFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAccPassFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAllowanceFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBSeparateFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBEPayment As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBDocFlag As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAutoTempPay As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAutoBid As System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAddVisa As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' Hidden inputs send their value to the browser and post it back, so whatever they hold
    ''' survives between requests.
    ''' </summary>
    Protected WithEvents TBOtherUnitFlag As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBCateGrpFlag As System.Web.UI.WebControls.TextBox
    Protected WithEvents ltCateGrpText As System.Web.UI.WebControls.Literal
    Protected WithEvents CBCateGrpFlag As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBAcmWordNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmMoney As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmTopWordNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmMarkDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents DDLWorkDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBEmpName As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmPayName As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmSubMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents BtnSubPhrase As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents TBAcmMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents BtnPhrase As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents TBAcpPrePayDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcpPayHour As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcpReturnDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents LBShowAllAcmWord As System.Web.UI.WebControls.Label
    Protected WithEvents PlaceHolder2 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents PlaceHolder7 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents BtnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents BtnEdit As System.Web.UI.WebControls.Button
    Protected WithEvents BtnDelete As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSave As System.Web.UI.WebControls.Button
    Protected WithEvents BtnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSearch As System.Web.UI.WebControls.Button
    Protected WithEvents BtnPrint1 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents TBSearchSql As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' TBFindSql, TBOrderTxt and TBModFlag are hidden inputs too, so their values come back on
    ''' every postback.
    ''' </summary>
    Protected WithEvents TBFindSql As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBOrderTxt As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBModFlag As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents LBRecordCnt As System.Web.UI.WebControls.Label
    Protected WithEvents DDLSortMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortPassFlag As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Calendar pickers from the ComponentArt web UI library.
    ''' </summary>
    Protected WithEvents UCDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCNeedDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCPassDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCReturnDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCPrePayDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents BtnPrint As System.Web.UI.WebControls.Button

    '系統使用變數
    Dim intDefYear As Integer
    ''' <summary>
    ''' Plain Dim fields are private and live only for one request, because each request builds a
    ''' new page instance. Any value needed on a later postback must be kept in a hidden input, view
    ''' state or session.
    ''' </summary>
    Dim intDefMonth As Integer

    'DG使用變數
    Dim BindFlag As Boolean = False
    ''' <summary>
    ''' Public fields can be read from inline expressions in the page markup, as well as from code.
    ''' </summary>
    Public strDefKidNum As String
    Public strModFlag As String

    Dim intAddAcmNo As Integer
    Dim intAddAcmYear As Integer
    '登入者帳號相關資料
    Dim strDefUserNo As String
    Dim strDefUserName As String
    Dim strDefDepNo As String
    Dim strDefDepName As String

    Dim strDefRankNo As String
    Dim strDefTeamNo As String
    Dim strDefTeamName As String
    Dim strLoginDepNo As String
    Dim strLoginUserName As String
    Dim strLoginUserNo As String
    Dim strLoginDepName As String
    Dim strMenuID As String

    Dim strAtkCode As String = ""
    Dim strAtkCodeForTmpPay As String = ""
    ''' <summary>
    ''' The default value is a CSS style string, so an element whose style is set from this field
    ''' stays hidden until the field is changed.
    ''' </summary>
    Public strShowByPassFlag As String = "display:none"
    Public strShowFlag As String = "display:none"

    Dim strDefUserLevel As String

    '是否限制期別
    Dim strLockDate As String
    ''' <summary>
    ''' Flags here are strings holding "0" or "1", not Booleans, so they must be compared as text.
    ''' </summary>
    Dim strLoadWorkDepFlag As String = "1"

    '是否顯示已歸檔之公文
    Dim intHisListFlag As Integer = 0
    ''' <summary>
    ''' bolFoceUnitPass starts False on every request, like every other plain field.
    ''' </summary>
    Dim bolFoceUnitPass As Boolean = False

    '其他檢查旗號
    Dim strLoadAddMe As String = ""
    Dim strAllowAdd As String = "1"
    Dim strLoadSortDepFlag As String = "0"

    ''' <summary>
    ''' These three fields are strongly typed, so calls on them are checked at compile time.
    ''' </summary>
    Private objCtrl1 As AppCtrls.UCProdApply    '一般主檔
    Private objCtrl2 As AppCtrls.UCActVisa      '簽核內容
    Private objCtrl3 As AppCtrls.UCActMainProd  '原預算內容

    ''' <summary>
    ''' Fields typed As Object are late-bound, so a misspelled member name fails only at run time.
    ''' </summary>
    Private objCtrl4 As Object
    Private objCtrl5 As Object
    Private objCtrl7 As Object

    Private objTmpCtrl1 As Object
    Private objTmpCtrl2 As Object
    Private objTmpCtrl3 As Object
    Private objTmpCtrl4 As Object
    Private objTmpCtrl5 As Object
    Private objTmpCtrl7 As Object

    ''' <summary>
    ''' strShowNotUnitPass defaults to "0", using the same string-flag style as the fields above.
    ''' </summary>
    Dim strShowNotUnitPass As String = "0"
    Dim strShowDDLOulYear As String

    Dim strDefBgtKind As String = ""
    Dim intDefAcmNoPrv As Integer = 0
    Dim strSortPassStage As String = "2"

    ''' <summary>
    ''' With these numeric defaults, a request that never assigns them reads 0.
    ''' </summary>
    Dim intUnitAcmYear As Integer = 0
    Dim dblUnitMoney As Double = 0
    ''' <summary>
    ''' intUnitTrlNo has no initializer, but a VB Integer field still starts at 0.
    ''' </summary>
    Dim intUnitTrlNo As Integer
    Dim strUnitAcmMemo As String = ""
    Dim strAcmWordNum As String

    Public strPassFrameSrc As String

    Dim strDefNextYearFlag As String = ""

    Dim strCateGrpFlag As String
    Dim strEnableWorkUserName As String
    Dim strEnableMarkDate As String
    Dim strAutoPassByModify As String = "0"

    ''' <summary>
    ''' Field initializers run as part of object construction before this empty body does. The page
    ''' therefore behaves the same as it would with the default parameterless constructor.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
