Imports System.Data
Imports System.Data.SqlClient
Imports ToolsFun

Namespace AppCtrls
    ''' <summary>
    ''' The payment of a payment case (actPay, pay year / pay no) and its budget-visa lines
    ''' (actPayVisa): one budget unit for the payment, and per line a plan, an outlay, a memo and
    ''' an amount. While the page adds or edits, the lines live in ViewState; otherwise the control
    ''' shows what is saved. It saves and deletes its rows within the transaction the page hands it.
    ''' </summary>
    Public Class UCActPayVisa
        Inherits UCVisaLines

        Public Event ReLoadStaff(ByVal strBgtDepCode As String)
        Public Event GetAcmWordNum()
        Public Event GetAcmMarkDate(ByRef strAcmMarkDate As String)
        Public Event SetBtnStatusByVisaMoneyLeft(ByVal bolAdd As Boolean, ByVal bolEdit As Boolean, ByVal bolDelete As Boolean)

        ''' <summary>The budget unit a new payment starts with.</summary>
        Public strCtrlBgtDepNo As String = ""
        Public strCtrlUserLevel As String
        Public strCtrlAcutoPrePayFlag As String
        Public strCtrlDefAcvPrePayFlag As String
        Public strShowByPassFlag As String
        Public strShowFundAccDetailNo As String
        Private intDefAcmNoPrv, intDefPayYear As Integer
        Private intDefPayNo As Integer = 1

        Public Sub New()
            ID = "UCActPayVisa"
        End Sub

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
                Return TotalMoney()
            End Get
        End Property

        Protected Overrides Function LoadLines() As DataTable
            Return MsDbFun.Query(Nothing, "SELECT V.acvPlanCode, V.codCodeVer, V.oulOutlayCode, O.oulOutlayName AS OulName, V.acvMemo, V.acvMoney, V.acvBgtDepCode" & _
                " FROM actPayVisa V LEFT JOIN codOutlay O ON O.codCodeVer=V.codCodeVer AND O.oulOutlayCode=V.oulOutlayCode" & _
                " WHERE V.acmYear=@p0 AND V.acmNo=@p1 AND V.acpPayYear=@p2 AND V.acpPayNo=@p3 ORDER BY V.acvNo", intDefYear, intDefAcmNo, intDefPayYear, intDefPayNo)
        End Function

        ' Chooses the budget unit by code, else the first.
        Private Sub SelectBgtDep(ByVal strDepNo As String)
            DDLBgtDep.SelectedIndex = Math.Max(0, WebDDListFun.FindIdx(DDLBgtDep.Items, strDepNo))
        End Sub

        Private Sub DDLBgtDep_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DDLBgtDep.SelectedIndexChanged
            RaiseEvent ReLoadStaff(DDLBgtDep.SelectedValue)
        End Sub

        Public Overrides Sub AddData()
            MyBase.AddData()
            SelectBgtDep(strCtrlBgtDepNo)
        End Sub

        Private Sub UCActPayVisa_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            ShowLines()
            If Not IsEditing() Then SelectBgtDep(If(Lines.Rows.Count > 0, Lines.Rows(0)("acvBgtDepCode") & "", strCtrlBgtDepNo & ""))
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
