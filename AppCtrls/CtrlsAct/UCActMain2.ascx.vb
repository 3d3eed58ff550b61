Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun

Namespace AppCtrls
    ''' <summary>
    ''' The bid awards (決標, actMain2) under the case (SetDefAcmNoPrv) or its re-sign (intCtrlAcmNo1)
    ''' the page shows: a list to choose one by its number acmNo2, and its date, memo and money. Shown
    ''' (not while adding or editing), it keeps the chosen award of the same case and re-sign (or the
    ''' one chosen in the list), else the newest, and hands the page its closed flag (SetVisaTypeVal,
    ''' changeable in mode 2) and whether Edit has an award (SetBtnStatusByVisaMoneyLeft); it does so in
    ''' the page's PreRender, before the page's check box takes its state for the next postback.
    ''' AddData gives the next number. It saves and deletes its row within the page's transaction.
    ''' The events are Shared (the page attaches them through the class name), heard by the request's page only.
    ''' </summary>
    Public Class UCActMain2
        Inherits UCSubMain

        Protected WithEvents DDLAcmNo2 As DropDownList

        Public Shared Custom Event DDLAcmNo2_ChangeEven As Action(Of Boolean)
            AddHandler(ByVal value As Action(Of Boolean))
                Attach("UCActMain2.DDLAcmNo2_ChangeEven", value)
            End AddHandler
            RemoveHandler(ByVal value As Action(Of Boolean))
                Detach("UCActMain2.DDLAcmNo2_ChangeEven", value)
            End RemoveHandler
            RaiseEvent(ByVal bolFlag As Boolean)
                CType(Handlers("UCActMain2.DDLAcmNo2_ChangeEven"), Action(Of Boolean))?.Invoke(bolFlag)
            End RaiseEvent
        End Event

        Public Shared Custom Event GetAllSessionData_Even As Action
            AddHandler(ByVal value As Action)
                Attach("UCActMain2.GetAllSessionData_Even", value)
            End AddHandler
            RemoveHandler(ByVal value As Action)
                Detach("UCActMain2.GetAllSessionData_Even", value)
            End RemoveHandler
            RaiseEvent()
                CType(Handlers("UCActMain2.GetAllSessionData_Even"), Action)?.Invoke()
            End RaiseEvent
        End Event

        Public Shared Custom Event SetBtnStatusByVisaMoneyLeft As Action(Of Boolean, Boolean, Boolean)
            AddHandler(ByVal value As Action(Of Boolean, Boolean, Boolean))
                Attach("UCActMain2.SetBtnStatusByVisaMoneyLeft", value)
            End AddHandler
            RemoveHandler(ByVal value As Action(Of Boolean, Boolean, Boolean))
                Detach("UCActMain2.SetBtnStatusByVisaMoneyLeft", value)
            End RemoveHandler
            RaiseEvent(ByVal bolAdd As Boolean, ByVal bolEdit As Boolean, ByVal bolDelete As Boolean)
                CType(Handlers("UCActMain2.SetBtnStatusByVisaMoneyLeft"), Action(Of Boolean, Boolean, Boolean))?.Invoke(bolAdd, bolEdit, bolDelete)
            End RaiseEvent
        End Event

        ''' <summary>(doc, separate, allowance, secretary, closed, closed changeable, secretary changeable)</summary>
        Public Shared Custom Event SetVisaTypeVal As Action(Of Boolean, Boolean, Boolean, Boolean, Boolean, Boolean, Boolean)
            AddHandler(ByVal value As Action(Of Boolean, Boolean, Boolean, Boolean, Boolean, Boolean, Boolean))
                Attach("UCActMain2.SetVisaTypeVal", value)
            End AddHandler
            RemoveHandler(ByVal value As Action(Of Boolean, Boolean, Boolean, Boolean, Boolean, Boolean, Boolean))
                Detach("UCActMain2.SetVisaTypeVal", value)
            End RemoveHandler
            RaiseEvent(ByVal bolDoc As Boolean, ByVal bolSeparate As Boolean, ByVal bolAllowance As Boolean, ByVal bolSecreary As Boolean, _
                       ByVal bolAccPass As Boolean, ByVal bolAccPassEnable As Boolean, ByVal bolSecrearyEnable As Boolean)
                CType(Handlers("UCActMain2.SetVisaTypeVal"), Action(Of Boolean, Boolean, Boolean, Boolean, Boolean, Boolean, Boolean))? _
                    .Invoke(bolDoc, bolSeparate, bolAllowance, bolSecreary, bolAccPass, bolAccPassEnable, bolSecrearyEnable)
            End RaiseEvent
        End Event

        ' Set by the page: the memo a new award starts with (strSetAcmMemo, the list's), the mode ("2": the closed flag is
        ' the accounting office's to change) and the re-sign (intCtrlAcmNo1, 0 for the case itself).
        Public strCtrlAcmKidNum, strCtrlModFlag, strCtrlStageFlag, strCtrlDefWorkDepNo, strCtrlLoginDepNo, strCtrlLoginUserName As String
        Public strAccPassFlag, strDefUserLevel, strSetAcmMemo As String
        Public intCtrlAcmNo1 As Integer
        Public bolDDLAcmNo2Flag As Boolean

        Public Sub New()
            ID = "UCActMain2"
        End Sub

        ''' <summary>The award chosen (or being added); 0 when there is none.</summary>
        Public ReadOnly Property GetAcmNo2Val As Integer
            Get
                Return CInt(Val(ViewState("AcmNo2") & ""))
            End Get
        End Property
        Public ReadOnly Property GetAcmMarkDate As String
            Get
                Return TBMarkDate.Text
            End Get
        End Property

        Protected Overrides Sub SetEnabled(ByVal bolEnabled As Boolean)
            TBMarkDate.Enabled = bolEnabled : TBMemo.Enabled = bolEnabled
            DDLAcmNo2.Enabled = Not bolEnabled
        End Sub

        Private Sub DDLAcmNo2_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DDLAcmNo2.SelectedIndexChanged
            ViewState("AcmNo2") = CInt(Val(DDLAcmNo2.SelectedValue))
            RaiseEvent DDLAcmNo2_ChangeEven(True)
        End Sub

        Public Sub AddData()
            ViewState("AcmNo") = intDefAcmNo : ViewState("AcmNo1") = intCtrlAcmNo1
            ViewState("AcmNo2") = CInt(MsDbFun.Scalar(Nothing, "SELECT ISNULL(MAX(acmNo2),0)+1 FROM actMain2 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2", _
                                                      intDefYear, intDefAcmNo, intCtrlAcmNo1))
            NewRow(DDLAcmNo2, GetAcmNo2Val, strSetAcmMemo)
            SetEnabled(True)
        End Sub

        Private Sub UCActMain2_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
            AddHandler Page.PreRender, AddressOf UCActMain2_PreRender
        End Sub

        Private Sub UCActMain2_PreRender(ByVal sender As Object, ByVal e As EventArgs)
            SetEnabled(IsEditing())
            If IsEditing() Then Return
            RaiseEvent GetAllSessionData_Even()
            Dim dt As DataTable = MsDbFun.Query(Nothing, "SELECT acmNo2, CONVERT(varchar, acmMarkDate, 111) AS MarkDate, acmMoney, acmMemo, acmPassFlag FROM actMain2" & _
                " WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 ORDER BY acmNo2", intDefYear, intDefAcmNo, intCtrlAcmNo1)
            Dim intAcmNo2 As Integer = -1
            If bolDDLAcmNo2Flag OrElse (Val(ViewState("AcmNo") & "") = intDefAcmNo AndAlso Val(ViewState("AcmNo1") & "") = intCtrlAcmNo1) Then intAcmNo2 = GetAcmNo2Val
            Dim dr As DataRow = ShowRow(DDLAcmNo2, dt, "acmNo2", intAcmNo2)
            ViewState("AcmNo") = intDefAcmNo : ViewState("AcmNo1") = intCtrlAcmNo1 : ViewState("AcmNo2") = intAcmNo2
            RaiseEvent SetVisaTypeVal(False, False, False, False, dr("acmPassFlag") & "" = "1", strCtrlModFlag = "2" AndAlso intAcmNo2 > 0, False)
            RaiseEvent SetBtnStatusByVisaMoneyLeft(False, intAcmNo2 = 0, False)
        End Sub

        ''' <summary>Writes the award being added (with the case's or re-sign's word number and units) or edited: date, money, memo.</summary>
        Public Sub SaveData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            If GetAcmNo2Val <= 0 Then Throw New ApplicationException("請先選擇決標次號。")
            Dim strDate As String = WebDateFun.StrToDate(TBMarkDate.Text)
            If strDate Is Nothing Then Throw New ApplicationException("決標日期格式錯誤。")
            Dim objVals() As Object = {intDefYear, ViewState("AcmNo"), ViewState("AcmNo1"), GetAcmNo2Val, strDate, GetAcmMoney, TBMemo.Text.Trim()}
            If strWorkStatus = "add" Then
                MsDbFun.Exec(trtmp, "INSERT INTO actMain2 (acmYear, acmNo, acmNo1, acmNo2, acmWordNum, acmMarkDate, acmMoney, acmMemo, acmWorkUnitNo, acmBgtUnitNo, acmAutoBidFlag)" & _
                             " SELECT M.acmYear, M.acmNo, @p2, @p3, M.acmWordNum, @p4, @p5, @p6, ISNULL(M1.acmWorkUnitNo, M.acmWorkUnitNo), ISNULL(M1.acmBgtUnitNo, M.acmBgtUnitNo), '0'" & _
                             " FROM actMain M LEFT JOIN actMain1 M1 ON M1.acmYear=M.acmYear AND M1.acmNo=M.acmNo AND M1.acmNo1=@p2 WHERE M.acmYear=@p0 AND M.acmNo=@p1", objVals)
            Else
                MsDbFun.Exec(trtmp, "UPDATE actMain2 SET acmMarkDate=@p4, acmMoney=@p5, acmMemo=@p6 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 AND acmNo2=@p3", objVals)
            End If
        End Sub

        ''' <summary>Deletes the chosen award, within the page's transaction.</summary>
        Public Sub DeleteData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            If GetAcmNo2Val <= 0 Then Throw New ApplicationException("請先選擇決標次號。")
            MsDbFun.Exec(trtmp, "DELETE FROM actMain2 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 AND acmNo2=@p3", intDefYear, ViewState("AcmNo"), ViewState("AcmNo1"), GetAcmNo2Val)
        End Sub
    End Class
End Namespace
