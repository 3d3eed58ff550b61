Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports DB.Base.BIZ
Imports DB.BasicData.DAT
Imports ToolsFun

Namespace AppCtrls
    ''' <summary>
    ''' The re-signs (再簽, actMain1) of the case the page shows (SetDefAcmNoPrv): a list to choose one
    ''' by its number acmNo1, and its date, work unit, handler, memo and money. Showing a re-sign it
    ''' hands the page its options (SetVisaTypeVal) and approvals (SetAcmUnitPassVal, SetSecPassVal,
    ''' SetAccPassVal); after a save or a search it asks the page which one to choose (SetAcmNo1Data),
    ''' else it keeps the chosen one or, for another case, takes the newest. AddData gives the next
    ''' number under the case. It saves and deletes its row within the transaction the page hands it.
    ''' </summary>
    Public Class UCActMain1
        Inherits UCSubMain

        Protected WithEvents DDLAcmNo1 As DropDownList
        Protected WithEvents DDLWorkDep As DropDownList
        Protected WithEvents TBWorkUser As TextBox

        Public Event DDLAcmNo1_ChangeEven(ByVal bolFlag As Boolean)
        Public Event CallSearchFun(ByVal intAcmNo1 As Integer)
        Public Event GetAllSessionData_Even()
        Public Event SetBtnStatusByVisaMoneyLeft(ByVal bolAdd As Boolean, ByVal bolEdit As Boolean, ByVal bolDelete As Boolean)
        Public Event SetVisaTypeVal(ByVal bolDoc As Boolean, ByVal bolSeparate As Boolean, ByVal bolAllowance As Boolean, ByVal bolEtcPayment As Boolean, _
                                    ByVal bolAutoBid As Boolean, ByVal bolAutoTmpPay As Boolean)
        Public Event SetAccPassVal(ByVal strFlag As String, ByVal strUser As String, ByVal strDate As String, ByVal strMemo As String, ByVal dblMoney As Double)
        Public Event SetSecPassVal(ByVal strFlag As String, ByVal strUser As String, ByVal strDate As String, ByVal strMemo As String, ByVal dblMoney As Double)
        Public Event SetAcmUnitPassVal(ByVal strFlag As String, ByVal strUser As String, ByVal strDate As String, ByVal strMemo As String, ByVal dblMoney As Double)
        Public Event SetAcmNo1Data(ByRef intAcmNo1 As Integer)

        ' Set by the page. On add: the handler (strSetWorkUserName, editable with strCtrlEnableWorkUserName
        ' "1"), the memo (strSetAcmMemo, the case's as the list shows it), the work unit (the list's,
        ' strCtrlDefSortWorkDepCode, else the case's); the date is editable with strCtrlEnableMarkDate "1".
        ' The option flags ("1"/"0") and the creating user (strCtrlLoginUserName) are saved with the re-sign.
        Public strCtrlAcmKidNum, strCtrlBaseAcmKidNum, strCtrlModFlag, strCtrlStageFlag, strCtrlCateGrpFlag As String
        Public strCtrlLoginDepNo, strCtrlLoginUserName, strCtrlDefWorkDepNo, strCtrlDefUserName, strSetWorkUserName, strSetAcmMemo As String
        Public strCtrlDefSortWorkDepCode, strCtrlDefSortBgtDepCode, strCtrlEnableWorkUserName, strCtrlEnableMarkDate As String
        Public strDocFlag, strSeparateFlag, strAllowanceFlag, strCtrlAcmEtcPayment, strAutoBidFlag, strAutoPrePayFlag As String
        Public bolDDLAcmNo1Flag As Boolean

        Public Sub New()
            ID = "UCActMain1"
        End Sub

        ''' <summary>The re-sign chosen (or being added); 0 when the case has none.</summary>
        Public ReadOnly Property GetAcmNo1Val As Integer
            Get
                Return CInt(Val(ViewState("AcmNo1") & ""))
            End Get
        End Property
        Public ReadOnly Property GetAcmWorkUnitNo As String
            Get
                Return DDLWorkDep.SelectedValue
            End Get
        End Property

        Protected Overrides Sub SetEnabled(ByVal bolEnabled As Boolean)
            TBMarkDate.Enabled = bolEnabled AndAlso strCtrlEnableMarkDate & "" = "1"
            TBWorkUser.Enabled = bolEnabled AndAlso strCtrlEnableWorkUserName & "" = "1"
            DDLWorkDep.Enabled = bolEnabled : TBMemo.Enabled = bolEnabled
            DDLAcmNo1.Enabled = Not bolEnabled
        End Sub

        ' Chooses the work unit by code, listing it when it is not listed.
        Private Sub SetWorkDep(ByVal strDepNo As String)
            If strDepNo <> "" AndAlso DDLWorkDep.Items.FindByValue(strDepNo) Is Nothing Then DDLWorkDep.Items.Add(New ListItem(strDepNo, strDepNo))
            DDLWorkDep.SelectedIndex = WebDDListFun.FindIdx(DDLWorkDep.Items, strDepNo)
        End Sub

        Private Sub UCActMain1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            If Not IsPostBack Then WebDDListFun.SetItems(DDLWorkDep, BasicDataDT.GetDepDT(, , , Date.Today))
        End Sub

        Private Sub DDLAcmNo1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DDLAcmNo1.SelectedIndexChanged
            ViewState("AcmNo1") = CInt(Val(DDLAcmNo1.SelectedValue))
            RaiseEvent DDLAcmNo1_ChangeEven(True)
        End Sub

        Public Sub AddData()
            ViewState("AcmNo") = intDefAcmNo
            ViewState("AcmNo1") = CInt(MsDbFun.Scalar(Nothing, "SELECT ISNULL(MAX(acmNo1),0)+1 FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1", intDefYear, intDefAcmNo))
            NewRow(DDLAcmNo1, GetAcmNo1Val, strSetAcmMemo)
            Dim strDepNo As String = strCtrlDefSortWorkDepCode & ""
            If strDepNo = "" Then strDepNo = MsDbFun.Scalar(Nothing, "SELECT acmWorkUnitNo FROM actMain WHERE acmYear=@p0 AND acmNo=@p1", intDefYear, intDefAcmNo) & ""
            SetWorkDep(strDepNo)
            TBWorkUser.Text = strSetWorkUserName & ""
            SetEnabled(True)
        End Sub

        Private Sub UCActMain1_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            SetEnabled(IsEditing())
            If IsEditing() Then Return
            Dim dt As DataTable = MsDbFun.Query(Nothing, "SELECT M1.acmNo1, CONVERT(varchar, M1.acmMarkDate, 111) AS MarkDate, M1.acmWorkUnitNo, M1.acmWorkUserNo, M1.acmMoney," & _
                " M1.acmMemo, M1.acmDocFlag, M1.acmSeparateFlag, M1.acmAllowanceFlag, M1.acmEtcPayment, M1.acmAutoBidFlag, M1.acmAutoPrePayFlag, M1.acmPassFlag," & _
                " M1.acmPassUser, CONVERT(varchar, M1.acmPassDate, 111) AS PassDate, M1.acmPassMemo, M1.acmUnitPassFlag, M1.acmUnitPassUser," & _
                " CONVERT(varchar, M1.acmUnitPassDate, 111) AS UnitPassDate, P.acmProdAssFlag, P.acmProdAssUser, CONVERT(varchar, P.acmProdAssDate, 111) AS ProdAssDate," & _
                " P.acmProdAssMemo FROM actMain1 M1 LEFT JOIN actMainProd P ON P.acmYear=M1.acmYear AND P.acmNo=M1.acmNo AND P.acmNo1=M1.acmNo1" & _
                " WHERE M1.acmYear=@p0 AND M1.acmNo=@p1 ORDER BY M1.acmNo1", intDefYear, intDefAcmNo)
            Dim intFind As Integer = 0
            RaiseEvent SetAcmNo1Data(intFind)
            Dim intAcmNo1 As Integer = -1
            If intFind > 0 Then
                intAcmNo1 = intFind
            ElseIf bolDDLAcmNo1Flag OrElse Val(ViewState("AcmNo") & "") = intDefAcmNo Then
                intAcmNo1 = GetAcmNo1Val
            End If
            Dim dr As DataRow = ShowRow(DDLAcmNo1, dt, "acmNo1", intAcmNo1)
            ViewState("AcmNo") = intDefAcmNo
            ViewState("AcmNo1") = intAcmNo1
            SetWorkDep(dr("acmWorkUnitNo") & "")
            TBWorkUser.Text = dr("acmWorkUserNo") & ""
            RaiseEvent SetVisaTypeVal(dr("acmDocFlag") & "" = "1", dr("acmSeparateFlag") & "" = "1", dr("acmAllowanceFlag") & "" = "1", _
                                      dr("acmEtcPayment") & "" = "1", dr("acmAutoBidFlag") & "" = "1", dr("acmAutoPrePayFlag") & "" = "1")
            RaiseEvent SetAcmUnitPassVal(dr("acmUnitPassFlag") & "", dr("acmUnitPassUser") & "", dr("UnitPassDate") & "", "", 0)
            RaiseEvent SetSecPassVal(dr("acmProdAssFlag") & "", dr("acmProdAssUser") & "", dr("ProdAssDate") & "", dr("acmProdAssMemo") & "", 0)
            RaiseEvent SetAccPassVal(dr("acmPassFlag") & "", dr("acmPassUser") & "", dr("PassDate") & "", dr("acmPassMemo") & "", Val(dr("acmMoney") & ""))
        End Sub

        ''' <summary>Writes the re-sign being added or edited (its number, work unit, handler, date and month, memo, money, options), within the page's transaction.</summary>
        Public Sub SaveData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            If GetAcmNo1Val <= 0 Then Throw New ApplicationException("請先選擇再簽次號。")
            Dim strDate As String = WebDateFun.StrToDate(TBMarkDate.Text)
            If strDate Is Nothing Then Throw New ApplicationException("再簽日期格式錯誤。")
            Dim intMonth, intDay As Integer
            BaseBiz.GetAccountDate(TBMarkDate.Text, intDefYear, intDefMonth, intMonth, intDay)
            Dim objVals() As Object = {intDefYear, intDefAcmNo, GetAcmNo1Val, intMonth, strDate, GetAcmWorkUnitNo, TBWorkUser.Text.Trim(), GetAcmMoney, TBMemo.Text.Trim(), _
                                       strDocFlag & "", strSeparateFlag & "", strAllowanceFlag & "", strCtrlAcmEtcPayment & "", strAutoBidFlag & "", strAutoPrePayFlag & "", _
                                       strCtrlLoginUserName & ""}
            If strWorkStatus = "add" Then
                MsDbFun.Exec(trtmp, "INSERT INTO actMain1 (acmYear, acmNo, acmNo1, acmWordNum, acmBgtUnitNo, acmMonth, acmMarkDate, acmWorkUnitNo, acmWorkUserNo, acmMoney," & _
                             " acmMemo, acmDocFlag, acmSeparateFlag, acmAllowanceFlag, acmEtcPayment, acmAutoBidFlag, acmAutoPrePayFlag, acmCreateDate, acmCreateUser)" & _
                             " SELECT acmYear, acmNo, @p2, acmWordNum, acmBgtUnitNo, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, GETDATE(), @p15" & _
                             " FROM actMain WHERE acmYear=@p0 AND acmNo=@p1", objVals)
            Else
                MsDbFun.Exec(trtmp, "UPDATE actMain1 SET acmMonth=@p3, acmMarkDate=@p4, acmWorkUnitNo=@p5, acmWorkUserNo=@p6, acmMoney=@p7, acmMemo=@p8, acmDocFlag=@p9," & _
                             " acmSeparateFlag=@p10, acmAllowanceFlag=@p11, acmEtcPayment=@p12, acmAutoBidFlag=@p13, acmAutoPrePayFlag=@p14" & _
                             " WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2", objVals)
            End If
        End Sub

        ''' <summary>Deletes the chosen re-sign and its ready flag, within the page's transaction.</summary>
        Public Sub DeleteData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            If GetAcmNo1Val <= 0 Then Throw New ApplicationException("請先選擇再簽次號。")
            MsDbFun.Exec(trtmp, "DELETE FROM actMain1Stage WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2; DELETE FROM actMain1 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2", _
                         intDefYear, intDefAcmNo, GetAcmNo1Val)
        End Sub
    End Class
End Namespace
