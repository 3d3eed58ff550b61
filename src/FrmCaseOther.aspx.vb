' Declares the code-behind fields of an ASP.NET Web Forms page: the WithEvents fields bound to
' controls in the page markup, and the fields that hold one request's working state, from user,
' department and year defaults to user-control references and string-coded flags. ASP.NET builds a
' new page instance for each request, so every field starts again from its initializer or type
' default each time. Any value that must outlive a round trip has to travel another way, such as
' the hidden inputs declared here, whose values come back with each postback.
Imports System.Data.SqlClient
Imports MyDBTools.SysDbTools
Imports DB.BaseSql.DAT
Imports BL.ActFun.Biz
Imports DB.ActFun.DAT
Imports BL.ActFun.Biz.BL
Imports BL.ActBudgetCheck.Biz.BL
Imports DB.ActToOldAcc.BIZ
Imports DB.Base.BIZ
Imports DB.SystemData.DAT

Partial Public Class FrmCaseOther
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' WithEvents lets methods of the class attach to these controls through Handles clauses. Each
    ''' field is filled only if its name matches a control ID in the markup.
    ''' </summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents TablePass As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents LBPassDate As Global.System.Web.UI.WebControls.Label
    Protected WithEvents TBAcmPassDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents divdatamsg As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents LBDataMsg As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The browser posts HtmlInputHidden values back, so unlike the plain fields below they keep
    ''' their content across postbacks.
    ''' </summary>
    Protected WithEvents TBOtherUnitFlag As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents CBAcmUnitPassFlag As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBSecrearyFlag As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAccPassFlag As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAllowanceFlag As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBSeparateFlag As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBEPayment As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBDocFlag As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAutoTempPay As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents CBAddVisa As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents PlaceHolder1 As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents PlaceHolder2 As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents PlaceHolder9 As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents BtnPayDtlData As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents TBPayDtlData As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents BtnAdd As Global.System.Web.UI.WebControls.Button
    Protected WithEvents BtnEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents BtnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents BtnSearch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents BtnPrint1 As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents DDLReport As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBSearchSql As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents TBFindSql As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBOrderTxt As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBModFlag As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents LBRecordCnt As Global.System.Web.UI.WebControls.Label
    Protected WithEvents DDLSortMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortDep As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortAccPassFlag As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents UCPassDate As Global.ComponentArt.Web.UI.Calendar

    Private intDefYear As Integer '西元年
    Private intDefMonth As Integer
    ''' <summary>
    ''' Dim at class level makes this field Private, and it is False again on every request.
    ''' </summary>
    Dim BindFlag As Boolean = False
    Public strDefKidNum As String
    Public strModFlag As String
    Private intAddAcmNo As Integer
    Private intAddAcmYear As Integer
    Private strDefUserNo As String
    Private strDefUserName As String
    Private strDefUserLevel As String
    Private strDefDepNo As String
    Private strDefDepName As String
    Private strDefRankNo As String
    Private strDefTeamNo As String
    Private strDefTeamName As String
    Private strLoginDepNo As String
    Private strLoginUserName As String
    Private strLoginUserNo As String
    Private strLoginDepName As String
    Private objCtrl1 As AppCtrls.UCActMain
    ''' <summary>
    ''' Each objTmpCtrl field starts as a bare Object instance rather than Nothing, so it is never
    ''' Nothing until something reassigns it.
    ''' </summary>
    Private objTmpCtrl1 As New Object
    Private objCtrl2 As AppCtrls.UCActPayVisa
    Private objTmpCtrl2 As New Object
    Private objCtrl3 As AppCtrls.UCActMainProd
    Private objTmpCtrl3 As New Object
    Private objCtrl4 As AppCtrls.UCProdApply
    Private objTmpCtrl4 As New Object
    ''' <summary>
    ''' Typed as Object, like objCtrl7 and objCtrl8, so member calls through it are late-bound and
    ''' resolve at run time. Such calls compile only with Option Strict Off.
    ''' </summary>
    Private objCtrl5 As Object
    Private objTmpCtrl5 As New Object
    Private objCtrl6 As AppCtrls.UCPayName
    Private objTmpCtrl6 As New Object
    Private objCtrl7 As Object
    Private objTmpCtrl7 As New Object
    Private objCtrl8 As Object
    Private objTmpCtrl8 As New Object
    Private objCtrl9 As AppCtrlGrpItem.CtrlPayGrpItemData
    Private objTmpCtrl9 As New Object
    Public strShowFlag As String
    ''' <summary>
    ''' Holds an inline CSS declaration that hides an element when it is written into the element's
    ''' style attribute.
    ''' </summary>
    Public strShowFlagByAcmKidNum As String = "display:none"
    Private strShowPassFlag As String
    Private intHisListFlag As Integer
    Private strLoadAddMe As String = ""
    ''' <summary>
    ''' These flags hold the strings "0" and "1" rather than Booleans, so any test on them has to
    ''' compare text.
    ''' </summary>
    Private strAllowAdd As String = "1"
    Private strShowNotUnitPass As String = "0"
    Private strLoadSortDepFlag As String = "0"
    ''' <summary>
    ''' A missing key gives Nothing, and appending "" turns that into an empty string. Val of "" is
    ''' 0, so the field becomes "0". A setting of "1" gives "1", while "abc" gives "0" because Val
    ''' stops at the first non-numeric character.
    ''' </summary>
    Private strSentFlag As String = Val(System.Configuration.ConfigurationManager.AppSettings("SentVisaDataToAccSys") & "").ToString
    Private intUnitYear As Integer '年度
    Private strUnitKey As String   '單位別
    Private dblUnitMoney As Double = 0   '其他單位的金額
    Private strAcmWordNum As String
    Public strPassFrameSrc As String
    Private strCateGrpFlag As String = ""
    Private strSortPassStage As String = "3"
    Private strAtkCode As String = ""
    Private strAtkCodeForTmpPay As String = ""
    Private strMenuID As String
    Private intUsrNo As Integer = 0
    Private intUsePowerNo As Integer = 0
    Private strAutoPassByModify As String = "0"
    Private strEnableMarkDate As String
    Private strEnableWorkUserName As String
    Private strLockDate As String
    Private strDefAcvPrePayFlag As String = ""
    Private strShowFundAccDetailNo As String = ""
    Private strchkPowerFlag As String '權限

    ''' <summary>
    ''' Visual Basic runs the field initializers above at the start of this constructor, after the
    ''' base Page constructor. Every page instance therefore reads the SentVisaDataToAccSys setting
    ''' again. ASP.NET needs this public parameterless constructor to create the page.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
