Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports DB.Base.BIZ
Imports DB.BaseSql.DAT
Imports DB.BasicData.DAT
Imports ToolsFun

Namespace AppCtrls
    ''' <summary>
    ''' The main data of a payment case (actMain): number, date, units, staff, amount, memo and the
    ''' approvals the page hands it. Outside add and edit it shows the case intCtrlAcmNoPrv; Add
    ''' draws the new case's acmNo, Save gives it its 動支編號. It asks the page for the flags of its
    ''' check boxes (GetAllSessionData_Even) when saving, and tells the page the shown case's flags
    ''' (SetVisaTypeVal) and approval (SetPassData) and a changed work unit (AutoSetBgtDepData).
    ''' It saves and deletes its row within the transaction the page hands it.
    ''' </summary>
    Public Class UCActMain
        Inherits System.Web.UI.UserControl

        Protected WithEvents TBAcmWordNum As TextBox
        Protected WithEvents TBAcmMarkDate As TextBox
        Protected WithEvents TBAcmTopWordNum As TextBox
        Protected WithEvents DDLWorkDep As DropDownList
        Protected WithEvents DDLStaff As DropDownList
        Protected WithEvents TBAcmMoney As TextBox
        Protected WithEvents TBAcmMemo As TextBox
        Protected WithEvents LBUnitPass As Label
        Protected WithEvents LBAccPass As Label

        Public Event GetAllSessionData_Even()
        Public Event SetBtnStatusByVisaMoneyLeft(ByVal bolAdd As Boolean, ByVal bolEdit As Boolean, ByVal bolDelete As Boolean)
        Public Event SetVisaTypeVal(ByVal bolDoc As Boolean, ByVal bolSeparate As Boolean, ByVal bolAllowance As Boolean, ByVal bolSecreary As Boolean, _
                                    ByVal bolAccPass As Boolean, ByVal bolUnitPass As Boolean, ByVal bolEtcPayment As Boolean, ByVal bolAutoPrePay As Boolean)
        Public Event AutoSetBgtDepData(ByVal strWorkDepCode As String, ByVal strWorkDepName As String)
        Public Event SetPassData(ByVal strPassDate As String, ByVal strPassName As String, ByVal strPassMemo As String, ByVal strPassMoney As String)

        Public strWorkStatus As String = ""
        Public intCtrlDefYear As Integer
        Public intCtrlDefMonth As Integer
        ''' <summary>The case shown outside add (acmNo).</summary>
        Public intCtrlAcmNoPrv As Integer
        Public strCtrlAcmKidNum As String
        Public strCtrlModFlag As String
        ''' <summary>The budget unit: the user's unit, then the payment's budget unit when saving.</summary>
        Public strCtrlBgtDepNo As String = ""
        Public strCtrlDefUserNo As String
        Public strCtrlDefUserName As String
        Public strCtrlTeamNo As String
        Public strCtrlLoginUserNo As String
        Public strCtrlLoginUserName As String
        Public strCtrlLoginDepNo As String
        Public strCtrlCateGrpFlag As String
        Public strCtrlAutoPrePayFlag As String
        ''' <summary>Style of the approval line ("display:block" shows it).</summary>
        Public strShowByPassFlag As String = "display:none"
        ''' <summary>"1": the date can be typed; else a new case is dated today.</summary>
        Public strCtrlEnableMarkDate As String
        ''' <summary>"1": the staff member can be chosen; else a new case is the default user's.</summary>
        Public strCtrlEnableWorkUserName As String
        Public strDefUserLevel As String
        Public strAccPassFlag, strAccPassUser, strAccPassDate As String
        Public strUnitPassFlag, strUnitPassUser, strUnitPassDate As String
        Public strCtrlDocFlag, strCtrlAllowanceFlag, strCtrlSeparateFlag, strCtrlEtcPayment As String

        Public Sub New()
            ID = "UCActMain"
        End Sub

        Private Function IsAdding() As Boolean
            Return strWorkStatus & "" = "add"
        End Function

        Private Function IsEditing() As Boolean
            Return IsAdding() OrElse strWorkStatus & "" = "edit"
        End Function

        ''' <summary>The case's acmNo: the one drawn by Add while adding, else the case shown.</summary>
        Public ReadOnly Property GetAcmNo As Integer
            Get
                If IsAdding() Then Return CInt(Val(ViewState("NewAcmNo") & ""))
                Return intCtrlAcmNoPrv
            End Get
        End Property

        Public ReadOnly Property GetAcmWordNum As String
            Get
                If IsAdding() Then Return ViewState("NewWordNum") & ""
                Return Field("acmWordNum")
            End Get
        End Property

        ''' <summary>The date as typed (ROC).</summary>
        Public ReadOnly Property GetAcmMarkDate As String
            Get
                Return TBAcmMarkDate.Text.Trim()
            End Get
        End Property

        Public ReadOnly Property GetAcmTopWordNum As String
            Get
                If IsEditing() Then Return TBAcmTopWordNum.Text.Trim()
                Return Field("acmTopWordNum")
            End Get
        End Property

        ''' <summary>The accounting approval's date of the case shown ("yyyy/MM/dd"), "" when there is none.</summary>
        Public ReadOnly Property GetPassDate As String
            Get
                If IsAdding() Then Return ""
                Return Field("acmPassDate")
            End Get
        End Property

        Public WriteOnly Property SetAcmMoney As Double
            Set(ByVal value As Double)
                TBAcmMoney.Text = Format(value, "#,0")
            End Set
        End Property

        ' The saved row of the case (Nothing when there is none), read within the request's open transaction, if any.
        Private Function Row() As DataRow
            Dim dtRow As DataTable = MsDbFun.Query(MsDbFun.OpenTrans, "SELECT acmWordNum, CONVERT(varchar, acmMarkDate, 111) AS acmMarkDate, acmTopWordNum, acmWorkUnitNo, acmEmpNo," & _
                " acmMoney, acmSubMemo, acmProdLevelKind, acmProdKind, acmProdVisaKind, acmEtcPayment, acmAutoPrePayFlag, acmPassFlag, acmPassUser, acmPassMemo," & _
                " CONVERT(varchar, acmPassDate, 111) AS acmPassDate, acmUnitPassFlag, acmUnitPassUser, CONVERT(varchar, acmUnitPassDate, 111) AS acmUnitPassDate," & _
                " (SELECT MP.acmProdAssFlag FROM actMainProd MP WHERE MP.acmYear=actMain.acmYear AND MP.acmNo=actMain.acmNo AND MP.acmNo1=0) AS acmProdAssFlag" & _
                " FROM actMain WHERE acmYear=@p0 AND acmNo=@p1", intCtrlDefYear, GetAcmNo)
            Return If(dtRow.Rows.Count > 0, dtRow.Rows(0), Nothing)
        End Function

        Private Function Field(ByVal strName As String) As String
            Dim dr As DataRow = Row()
            Return If(dr Is Nothing, "", dr(strName) & "")
        End Function

        Private Sub UCActMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            If Not IsPostBack Then WebDDListFun.SetItems(DDLWorkDep, BasicDataDT.GetDepDT(, , , Date.Today))
        End Sub

        ''' <summary>Lists the staff of the unit, the default user chosen when listed.</summary>
        Public Sub LoadDDLStaff(ByVal strDepCode As String)
            WebDDListFun.SetItems(DDLStaff, DB.BasicData.DAT.BasicData.GetStaffDataForDDL(1, strDepCode))
            DDLStaff.SelectedIndex = Math.Max(0, WebDDListFun.FindIdx(DDLStaff.Items, strCtrlDefUserNo))
        End Sub

        Private Sub DDLWorkDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DDLWorkDep.SelectedIndexChanged
            LoadDDLStaff(DDLWorkDep.SelectedValue)
            RaiseEvent AutoSetBgtDepData(DDLWorkDep.SelectedValue, DDLWorkDep.SelectedItem.Text)
        End Sub

        Private Sub SetEnabled(ByVal bolEnabled As Boolean)
            TBAcmMarkDate.Enabled = bolEnabled AndAlso strCtrlEnableMarkDate = "1"
            DDLStaff.Enabled = bolEnabled AndAlso strCtrlEnableWorkUserName = "1"
            For Each objCtrl As WebControl In New WebControl() {TBAcmTopWordNum, DDLWorkDep, TBAcmMoney, TBAcmMemo}
                objCtrl.Enabled = bolEnabled
            Next
        End Sub

        ' Shows a saved case (an empty form in the budget unit's unit when dr is Nothing).
        Private Sub ShowRow(ByVal dr As DataRow)
            Dim strGet As Func(Of String, String) = Function(strName) If(dr Is Nothing, "", dr(strName) & "")
            TBAcmWordNum.Text = strGet("acmWordNum")
            TBAcmMarkDate.Text = BaseBiz.WDateToCDate(strGet("acmMarkDate"))
            TBAcmTopWordNum.Text = strGet("acmTopWordNum")
            DDLWorkDep.SelectedIndex = Math.Max(0, WebDDListFun.FindIdx(DDLWorkDep.Items, If(dr Is Nothing, strCtrlBgtDepNo, strGet("acmWorkUnitNo"))))
            LoadDDLStaff(DDLWorkDep.SelectedValue)
            If dr IsNot Nothing Then DDLStaff.SelectedIndex = WebDDListFun.FindIdx(DDLStaff.Items, strGet("acmEmpNo"))
            TBAcmMoney.Text = If(strGet("acmMoney") = "", "", Format(dr("acmMoney"), "#,0"))
            TBAcmMemo.Text = strGet("acmSubMemo")
            LBUnitPass.Text = If(strGet("acmUnitPassFlag") = "1", strGet("acmUnitPassUser") & " " & BaseBiz.WDateToCDate(strGet("acmUnitPassDate")), "")
            LBAccPass.Text = If(strGet("acmPassFlag") = "1", strGet("acmPassUser") & " " & BaseBiz.WDateToCDate(strGet("acmPassDate")), "")
        End Sub

        ''' <summary>Starts a new case: draws its acmNo and fills the form with the defaults (today, the user's unit and name).</summary>
        Public Sub AddData()
            ViewState("NewAcmNo") = MsDbFun.GetDbTableYearInc("actMain", "acmYear", intCtrlDefYear, "acmNo", 1, False, Nothing, Nothing)
            ViewState("NewWordNum") = ""
            ShowRow(Nothing)
            TBAcmMarkDate.Text = BaseBiz.WDateToCDate(Date.Today.ToString("yyyy/MM/dd"))
            SetEnabled(True)
        End Sub

        Public Sub EditData()
            ShowRow(Row())
            SetEnabled(True)
        End Sub

        Public Sub CancelData()
            SetEnabled(False)
        End Sub

        Public Sub BtnAddStatus()
            SetEnabled(True)
        End Sub

        Private Sub UCActMain_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            If Not IsEditing() Then
                Dim dr As DataRow = Row()
                ShowRow(dr)
                If dr IsNot Nothing Then
                    Dim bolFlag As Func(Of String, Boolean) = Function(strName) dr(strName) & "" = "1"
                    ' The secretary's confirmation is the one on the case's procurement row (acmProdKind is the separate-payment flag).
                    RaiseEvent SetVisaTypeVal(bolFlag("acmProdLevelKind"), bolFlag("acmProdKind"), bolFlag("acmProdVisaKind"), bolFlag("acmProdAssFlag"), _
                                              bolFlag("acmPassFlag"), bolFlag("acmUnitPassFlag"), bolFlag("acmEtcPayment"), bolFlag("acmAutoPrePayFlag"))
                    RaiseEvent SetPassData(dr("acmPassDate") & "", dr("acmPassUser") & "", dr("acmPassMemo") & "", dr("acmMoney") & "")
                End If
            End If
            SetEnabled(IsEditing())
            TBAcmWordNum.ToolTip = GetAcmNo.ToString()
        End Sub

        ''' <summary>
        ''' Writes the case (a new one gets its 動支編號 here) with the flags and approvals the page
        ''' hands over, within the page's transaction; throws with the message when the date, the
        ''' memo or the amount is missing.
        ''' </summary>
        Public Sub SaveData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            RaiseEvent GetAllSessionData_Even()
            MsDbFun.OpenTrans = trtmp
            If WebDateFun.StrToDate(TBAcmMarkDate.Text) Is Nothing Then Throw New Exception("請輸入正確的報支日期。")
            If TBAcmMemo.Text.Trim() = "" Then Throw New Exception("請輸入事由。")
            Dim dblMoney As Double = Val(Replace(TBAcmMoney.Text, ",", ""))
            If dblMoney <= 0 Then Throw New Exception("請輸入金額。")
            Dim intAccMonth, intAccDay As Integer
            BaseBiz.GetAccountDate(TBAcmMarkDate.Text, intCtrlDefYear, intCtrlDefMonth, intAccMonth, intAccDay)
            Dim strWorkDep As String = DDLWorkDep.SelectedValue
            Dim strFlag As Func(Of String, String) = Function(strVal) If(strVal & "" = "1", "1", "0")
            Dim lstCols As New List(Of String) From {"acmKidNum", "acmMonth", "acmTopWordNum", "acmMarkDate", "acmWorkUnitNo", "acmBgtUnitNo", "acmWorkUserNo", _
                "acmEmpNo", "acmMoney", "acmMemo", "acmSubMemo", "acmProdLevelKind", "acmProdVisaKind", "acmProdKind", "acmEtcPayment", "acmAutoPrePayFlag", _
                "acmPassFlag", "acmPassDate", "acmPassUser", "acmUnitPassFlag", "acmUnitPassDate", "acmUnitPassUser", "acmCateGrpFlag", "acmModifyDate", "acmModifyUser"}
            Dim lstVals As New ArrayList From {strCtrlAcmKidNum, intAccMonth, Txt(TBAcmTopWordNum.Text.Trim()), WebDateFun.StrToDate(TBAcmMarkDate.Text), strWorkDep, _
                If(strCtrlBgtDepNo & "" = "" OrElse strCtrlBgtDepNo = strWorkDep, Nothing, strCtrlBgtDepNo), _
                If(DDLStaff.SelectedItem Is Nothing, Nothing, DDLStaff.SelectedItem.Text), Txt(DDLStaff.SelectedValue), dblMoney, TBAcmMemo.Text.Trim(), TBAcmMemo.Text.Trim(), _
                strFlag(strCtrlDocFlag), strFlag(strCtrlAllowanceFlag), strFlag(strCtrlSeparateFlag), strFlag(strCtrlEtcPayment), strFlag(strCtrlAutoPrePayFlag), _
                strFlag(strAccPassFlag), WebDateFun.StrToDate(strAccPassDate), Txt(strAccPassUser), strFlag(strUnitPassFlag), WebDateFun.StrToDate(strUnitPassDate), _
                Txt(strUnitPassUser), Txt(strCtrlCateGrpFlag), Date.Now, Txt(strCtrlLoginUserName)}
            If IsAdding() Then
                Dim strWordNum As String = BasicActFun.GetNewAcmWordNum(Nothing, Nothing, 0, Nothing, Nothing, intCtrlDefYear)
                lstCols.AddRange({"acmWordNum", "acmTeaCode", "acmLoginUnitNo", "acmLoginUserNo", "acmCreateDate", "acmCreateUser", "acmYear", "acmNo"})
                lstVals.AddRange({strWordNum, Txt(strCtrlTeamNo), Txt(strCtrlLoginDepNo), Txt(strCtrlLoginUserNo), Date.Now, Txt(strCtrlLoginUserName), intCtrlDefYear, GetAcmNo})
                MsDbFun.Exec(trtmp, "INSERT INTO actMain (" & String.Join(", ", lstCols) & ") VALUES (" & _
                             String.Join(", ", lstCols.Select(Function(c, i) "@p" & i)) & ")", lstVals.ToArray())
                ViewState("NewWordNum") = strWordNum
            Else
                lstVals.AddRange({intCtrlDefYear, GetAcmNo})
                MsDbFun.Exec(trtmp, "UPDATE actMain SET " & String.Join(", ", lstCols.Select(Function(c, i) c & "=@p" & i)) & _
                             " WHERE acmYear=@p" & lstCols.Count & " AND acmNo=@p" & (lstCols.Count + 1), lstVals.ToArray())
            End If
        End Sub

        ' NULL for an empty text.
        Private Shared Function Txt(ByVal strVal As String) As Object
            Return If(strVal & "" = "", Nothing, strVal)
        End Function

        Public Sub DeleteData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            BaseAct.DeleteActMainData(intCtrlDefYear, GetAcmNo, strCtrlLoginUserName, Nothing, Nothing, trtmp)
        End Sub
    End Class
End Namespace
