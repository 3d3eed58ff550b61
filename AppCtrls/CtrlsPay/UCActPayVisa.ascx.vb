Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports DB.BasicData.DAT
Imports ToolsFun

Namespace AppCtrls
    ''' <summary>
    ''' The payment of a payment case (actPay, pay year / pay no) and its budget-visa lines
    ''' (actPayVisa): one budget unit for the payment, and per line a plan, an outlay, a memo and
    ''' an amount. While the page adds or edits, the lines live in ViewState; otherwise the control
    ''' shows what is saved. It saves and deletes its rows within the transaction the page hands it.
    ''' </summary>
    Public Class UCActPayVisa
        Inherits System.Web.UI.UserControl

        Protected WithEvents LBWordNum As Label
        Protected WithEvents DDLBgtDep As DropDownList
        Protected WithEvents DGVisa As DataGrid
        Protected WithEvents DDLPlan As DropDownList
        Protected WithEvents DDLOul As DropDownList
        Protected WithEvents TBAcvMemo As TextBox
        Protected WithEvents TBAcvMoney As TextBox
        Protected WithEvents BtnAddVisa As Button
        Protected WithEvents LBTotal As Label

        Public Event ReLoadStaff(ByVal strBgtDepCode As String)
        Public Event GetAcmWordNum()
        Public Event GetAcmMarkDate(ByRef strAcmMarkDate As String)
        Public Event SetBtnStatusByVisaMoneyLeft(ByVal bolAdd As Boolean, ByVal bolEdit As Boolean, ByVal bolDelete As Boolean)

        ''' <summary>The word number shown, set by the page when the control raises GetAcmWordNum.</summary>
        Public intCtrlAcmWordNum As String = ""
        Public strCtrlAcmKidNum As String
        Public strCtrlModFlag As String
        ''' <summary>The budget unit a new payment starts with.</summary>
        Public strCtrlBgtDepNo As String = ""
        Public strCtrlUserLevel As String
        Public strCtrlAcutoPrePayFlag As String
        Public strCtrlDefAcvPrePayFlag As String
        Public strShowByPassFlag As String
        Public strShowFundAccDetailNo As String
        Private strWorkStatus As String = ""
        Private intDefYear, intDefMonth, intDefAcmNo, intDefAcmNoPrv, intDefPayYear As Integer
        Private intDefPayNo As Integer = 1

        Public Sub New()
            ID = "UCActPayVisa"
        End Sub

        Public WriteOnly Property SetWorkStatus As String
            Set(ByVal value As String)
                strWorkStatus = value & ""
            End Set
        End Property
        Public WriteOnly Property SetDefYear As Integer
            Set(ByVal value As Integer)
                intDefYear = value
            End Set
        End Property
        Public WriteOnly Property SetDefMonth As Integer
            Set(ByVal value As Integer)
                intDefMonth = value
            End Set
        End Property
        Public WriteOnly Property SetDefAcmNo As Integer
            Set(ByVal value As Integer)
                intDefAcmNo = value
            End Set
        End Property
        ''' <summary>The case the payment's lines draw on (acmNoPrv).</summary>
        Public WriteOnly Property SetDefAcmNoPrv As Integer
            Set(ByVal value As Integer)
                intDefAcmNoPrv = value
            End Set
        End Property
        Public WriteOnly Property SetDefPayYear As Integer
            Set(ByVal value As Integer)
                intDefPayYear = value
            End Set
        End Property
        Public WriteOnly Property SetDefPayNo As Integer
            Set(ByVal value As Integer)
                intDefPayNo = value
            End Set
        End Property

        ''' <summary>The payment's budget unit.</summary>
        Public ReadOnly Property GetBgtDep As String
            Get
                Return DDLBgtDep.SelectedValue
            End Get
        End Property

        ''' <summary>Chooses the budget unit by its name.</summary>
        Public WriteOnly Property SetBgtDep As String
            Set(ByVal value As String)
                Dim intIdx As Integer = WebDDListFun.FindIdx(DDLBgtDep.Items, value, True)
                If intIdx >= 0 Then DDLBgtDep.SelectedIndex = intIdx
            End Set
        End Property

        ''' <summary>The amount a new line starts with.</summary>
        Public WriteOnly Property SetAcvMoney As Double
            Set(ByVal value As Double)
                TBAcvMoney.Text = Format(value, "0")
            End Set
        End Property

        ''' <summary>The lines' total amount.</summary>
        Public ReadOnly Property GetVisaTotalMoney As Double
            Get
                Dim dblSum As Double = 0
                For Each dr As DataRow In Lines.Rows
                    dblSum += Val(dr("acvMoney") & "")
                Next
                Return dblSum
            End Get
        End Property

        Private Property Lines As DataTable
            Get
                If ViewState("PayVisaDT") Is Nothing Then ViewState("PayVisaDT") = LoadLines()
                Return CType(ViewState("PayVisaDT"), DataTable)
            End Get
            Set(ByVal value As DataTable)
                ViewState("PayVisaDT") = value
            End Set
        End Property

        Private Function LoadLines() As DataTable
            Return MsDbFun.Query(Nothing, "SELECT V.acvPlanCode, V.codCodeVer, V.oulOutlayCode, O.oulOutlayName AS OulName, V.acvMemo, V.acvMoney, V.acvBgtDepCode" & _
                " FROM actPayVisa V LEFT JOIN codOutlay O ON O.codCodeVer=V.codCodeVer AND O.oulOutlayCode=V.oulOutlayCode" & _
                " WHERE V.acmYear=@p0 AND V.acmNo=@p1 AND V.acpPayYear=@p2 AND V.acpPayNo=@p3 ORDER BY V.acvNo", intDefYear, intDefAcmNo, intDefPayYear, intDefPayNo)
        End Function

        Private Function IsEditing() As Boolean
            Return strWorkStatus = "add" OrElse strWorkStatus = "edit"
        End Function

        Private Sub SetEnabled(ByVal bolEnabled As Boolean)
            For Each objCtrl As WebControl In New WebControl() {DDLBgtDep, DDLPlan, DDLOul, TBAcvMemo, TBAcvMoney, BtnAddVisa}
                objCtrl.Enabled = bolEnabled
            Next
            DGVisa.Columns(4).Visible = bolEnabled
        End Sub

        Private Sub UCActPayVisa_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            If Not IsPostBack Then
                WebDDListFun.SetItems(DDLBgtDep, BasicDataDT.GetDepDT(, , , Date.Today))
                WebDDListFun.SetItems(DDLPlan, BasicDataDT.GetPlanDT("", intDefYear))
                WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BasicData.GetOutlayDT(Nothing, intDefYear))
            End If
        End Sub

        Private Sub DDLBgtDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DDLBgtDep.SelectedIndexChanged
            RaiseEvent ReLoadStaff(DDLBgtDep.SelectedValue)
        End Sub

        Public Sub AddData()
            Dim dt As DataTable = LoadLines()
            dt.Clear()
            Lines = dt
            DDLBgtDep.SelectedIndex = Math.Max(0, WebDDListFun.FindIdx(DDLBgtDep.Items, strCtrlBgtDepNo))
            SetEnabled(True)
        End Sub

        Public Sub EditData()
            SetEnabled(True)
        End Sub

        Public Sub CancelData()
            Lines = Nothing
        End Sub

        Public Sub BtnAddStatus()
            SetEnabled(True)
        End Sub

        Private Sub BtnAddVisa_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnAddVisa.Click
            Dim strOul() As String = (DDLOul.SelectedValue & ":").Split(":"c)
            Dim dt As DataTable = Lines
            dt.Rows.Add(DDLPlan.SelectedValue, Val(strOul(0)), strOul(1), If(DDLOul.SelectedItem Is Nothing, "", DDLOul.SelectedItem.Text), _
                        TBAcvMemo.Text.Trim(), Val(Replace(TBAcvMoney.Text, ",", "")), GetBgtDep)
            Lines = dt
            TBAcvMemo.Text = "" : TBAcvMoney.Text = ""
        End Sub

        Private Sub DGVisa_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles DGVisa.DeleteCommand
            Dim dt As DataTable = Lines
            dt.Rows.RemoveAt(e.Item.ItemIndex)
            Lines = dt
        End Sub

        Private Sub UCActPayVisa_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            If Not IsEditing() Then
                Lines = LoadLines()
                Dim strDep As String = If(Lines.Rows.Count > 0, Lines.Rows(0)("acvBgtDepCode") & "", strCtrlBgtDepNo & "")
                DDLBgtDep.SelectedIndex = Math.Max(0, WebDDListFun.FindIdx(DDLBgtDep.Items, strDep))
            End If
            SetEnabled(IsEditing())
            DGVisa.DataSource = Lines
            DGVisa.DataBind()
            LBTotal.Text = Format(GetVisaTotalMoney, "#,0")
            RaiseEvent GetAcmWordNum()
            LBWordNum.Text = intCtrlAcmWordNum
        End Sub

        ''' <summary>
        ''' Writes the payment (its amount the lines' total, its memo the case's) and replaces its
        ''' lines, within the page's transaction, after the case is saved; throws with the message
        ''' when there are no lines or they do not add up to the case's amount.
        ''' </summary>
        Public Sub SaveData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            If Lines.Rows.Count = 0 Then Throw New Exception("請輸入報支明細。")
            Dim dblAcmMoney As Double = Val(MsDbFun.Scalar(trtmp, "SELECT acmMoney FROM actMain WHERE acmYear=@p0 AND acmNo=@p1", intDefYear, intDefAcmNo) & "")
            Dim dblTotal As Double = GetVisaTotalMoney
            If dblTotal <> dblAcmMoney Then
                Throw New Exception("報支明細合計(" & Format(dblTotal, "#,0") & ")與金額(" & Format(dblAcmMoney, "#,0") & ")不符。")
            End If
            MsDbFun.Exec(trtmp, "DELETE FROM actPayVisa WHERE " & KeyWhere, intDefYear, intDefAcmNo, intDefPayYear, intDefPayNo)
            If CInt(MsDbFun.Scalar(trtmp, "SELECT COUNT(*) FROM actPay WHERE " & KeyWhere, intDefYear, intDefAcmNo, intDefPayYear, intDefPayNo)) = 0 Then
                MsDbFun.Exec(trtmp, "INSERT INTO actPay (acmYear, acmNo, acpPayYear, acpPayNo, acmNo1) VALUES (@p0, @p1, @p2, @p3, 0)", intDefYear, intDefAcmNo, intDefPayYear, intDefPayNo)
            End If
            MsDbFun.Exec(trtmp, "UPDATE actPay SET acpMoney=@p4, acpMemo=(SELECT acmSubMemo FROM actMain M WHERE M.acmYear=@p0 AND M.acmNo=@p1) WHERE " & KeyWhere, _
                         intDefYear, intDefAcmNo, intDefPayYear, intDefPayNo, dblTotal)
            Dim i As Integer = 0
            For Each dr As DataRow In Lines.Rows
                i += 1
                MsDbFun.Exec(trtmp, "INSERT INTO actPayVisa (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acvBgtDepCode, acvPlanCode, codCodeVer, oulOutlayCode, acvMemo, acvMoney, acmNoPrv)" & _
                             " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)", intDefYear, intDefAcmNo, intDefPayYear, intDefPayNo, i, GetBgtDep, _
                             dr("acvPlanCode"), dr("codCodeVer"), dr("oulOutlayCode"), dr("acvMemo"), dr("acvMoney"), intDefAcmNoPrv)
            Next
        End Sub

        Private Const KeyWhere As String = "acmYear=@p0 AND acmNo=@p1 AND acpPayYear=@p2 AND acpPayNo=@p3"

        ''' <summary>Deletes the payment, its lines and its ready flag, within the page's transaction.</summary>
        Public Sub DeleteData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            MsDbFun.Exec(trtmp, "DELETE FROM actPayVisa WHERE " & KeyWhere & "; DELETE FROM actPayStage WHERE " & KeyWhere & "; DELETE FROM actPay WHERE " & KeyWhere, _
                         intDefYear, intDefAcmNo, intDefPayYear, intDefPayNo)
        End Sub
    End Class
End Namespace
