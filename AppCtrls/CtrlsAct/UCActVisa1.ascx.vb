Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun

Namespace AppCtrls
    ''' <summary>
    ''' The budget-visa lines of a re-sign (actVisa1): each adds an amount (with a memo) to one of the
    ''' case's lines (actVisa, by its acvNo), whose unit, plan and outlay it takes. While the page adds
    ''' or edits, the lines live in ViewState; otherwise the control shows the saved lines of the
    ''' re-sign the page names when the control asks (GetCurrentAcmNo1Val). It saves and deletes its
    ''' rows within the transaction the page hands it.
    ''' </summary>
    Public Class UCActVisa1
        Inherits System.Web.UI.UserControl

        Protected WithEvents LBWordNum As Label
        Protected WithEvents LBTotal As Label
        Protected WithEvents DGVisa As DataGrid
        Protected WithEvents DDLLine As DropDownList
        Protected WithEvents TBAcvMemo As TextBox
        Protected WithEvents TBAcvMoney As TextBox
        Protected WithEvents BtnAddVisa As Button

        Public Event GetCurrentAcmNo1Val()
        Public Event SetBtnStatusByVisaMoneyLeft(ByVal bolAdd As Boolean, ByVal bolEdit As Boolean, ByVal bolDelete As Boolean)
        Public Event GetAcmMarkDate(ByRef strAcmMarkDate As String)

        ''' <summary>The word number shown.</summary>
        Public intCtrlAcmWordNum As String = ""
        Public strCtrlAcmKidNum, strCtrlModFlag, strCtrlStageFlag As String
        Public bolCtrlShowNextYearFlag As Boolean
        Private strWorkStatus As String = ""
        Private intDefYear, intDefMonth, intDefAcmNo, intDefAcmNoPrv, intDefAcmNo1 As Integer

        Public Sub New()
            ID = "UCActVisa1"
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
        ''' <summary>The case the re-sign hangs under, kept as the lines' acmNoPrv.</summary>
        Public WriteOnly Property SetDefAcmNoPrv As Integer
            Set(ByVal value As Integer)
                intDefAcmNoPrv = value
            End Set
        End Property
        Public WriteOnly Property SetDefAcmNo1 As Integer
            Set(ByVal value As Integer)
                intDefAcmNo1 = value
            End Set
        End Property

        ''' <summary>The lines' total amount.</summary>
        Public ReadOnly Property GetAllActVisaMoney As Double
            Get
                Dim dblSum As Double = 0
                For Each dr As DataRow In Lines.Rows
                    dblSum += Val(dr("acvMoney") & "")
                Next
                Return dblSum
            End Get
        End Property

        ''' <summary>Forgets the lines kept in ViewState, so the saved ones are read again.</summary>
        Public Sub ClearVSOutlayDT()
            Lines = Nothing
        End Sub

        ''' <summary>Keeps the lines entered (after a save that failed), so the user goes on with them.</summary>
        Public Sub SaveList1Data()
            ViewState("Visa1DT") = Lines
        End Sub

        Private Property Lines As DataTable
            Get
                If ViewState("Visa1DT") Is Nothing Then ViewState("Visa1DT") = LoadLines()
                Return CType(ViewState("Visa1DT"), DataTable)
            End Get
            Set(ByVal value As DataTable)
                ViewState("Visa1DT") = value
            End Set
        End Property

        Private Function LoadLines() As DataTable
            Return MsDbFun.Query(Nothing, "SELECT V.acvNo, V.acvPlanCode, O.oulOutlayName AS OulName, V.acvMemo, V.acvMoney FROM actVisa1 V" & _
                " LEFT JOIN codOutlay O ON O.codCodeVer=V.codCodeVer AND O.oulOutlayCode=V.oulOutlayCode" & _
                " WHERE V.acmYear=@p0 AND V.acmNo=@p1 AND V.acmNo1=@p2 ORDER BY V.acvNo", intDefYear, intDefAcmNo, intDefAcmNo1)
        End Function

        ' The case's lines to add to: value acvNo, text "no plan outlay memo".
        Private Sub FillCaseLines()
            DDLLine.Items.Clear()
            For Each dr As DataRow In CaseLines().Rows
                DDLLine.Items.Add(New ListItem(dr("acvNo") & " " & dr("acvPlanCode") & " " & dr("OulName") & " " & dr("acvMemo"), dr("acvNo").ToString()))
            Next
        End Sub

        Private Function CaseLines() As DataTable
            Return MsDbFun.Query(Nothing, "SELECT V.acvNo, V.acvPlanCode, O.oulOutlayName AS OulName, V.acvMemo FROM actVisa V" & _
                " LEFT JOIN codOutlay O ON O.codCodeVer=V.codCodeVer AND O.oulOutlayCode=V.oulOutlayCode WHERE V.acmYear=@p0 AND V.acmNo=@p1 ORDER BY V.acvNo", intDefYear, intDefAcmNo)
        End Function

        Private Function IsEditing() As Boolean
            Return strWorkStatus = "add" OrElse strWorkStatus = "edit"
        End Function

        Private Sub SetEnabled(ByVal bolEnabled As Boolean)
            For Each objCtrl As WebControl In New WebControl() {DDLLine, TBAcvMemo, TBAcvMoney, BtnAddVisa}
                objCtrl.Enabled = bolEnabled
            Next
            DGVisa.Columns(5).Visible = bolEnabled
        End Sub

        Public Sub AddData()
            Dim dt As DataTable = LoadLines()
            dt.Clear()
            Lines = dt
            FillCaseLines()
            SetEnabled(True)
        End Sub

        Public Sub EditData()
            FillCaseLines()
            SetEnabled(True)
        End Sub

        Public Sub CancelData()
            Lines = Nothing
        End Sub

        Public Sub BtnAddStatus()
            SetEnabled(True)
        End Sub

        ' Adds the amount to the chosen line of the case; a line chosen again replaces its amount.
        Private Sub BtnAddVisa_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnAddVisa.Click
            Dim drCase() As DataRow = CaseLines().Select("acvNo=" & CInt(Val(DDLLine.SelectedValue)))
            If drCase.Length = 0 Then Return
            Dim dt As DataTable = Lines
            For Each dr As DataRow In dt.Select("acvNo=" & drCase(0)("acvNo"))
                dt.Rows.Remove(dr)
            Next
            dt.Rows.Add(drCase(0)("acvNo"), drCase(0)("acvPlanCode"), drCase(0)("OulName"), TBAcvMemo.Text.Trim(), Val(Replace(TBAcvMoney.Text, ",", "")))
            dt.DefaultView.Sort = "acvNo"
            Lines = dt.DefaultView.ToTable()
            TBAcvMemo.Text = "" : TBAcvMoney.Text = ""
        End Sub

        Private Sub DGVisa_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles DGVisa.DeleteCommand
            Dim dt As DataTable = Lines
            dt.Rows.RemoveAt(e.Item.ItemIndex)
            Lines = dt
        End Sub

        Private Sub UCActVisa1_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            RaiseEvent GetCurrentAcmNo1Val()
            If Not IsEditing() Then Lines = LoadLines()
            SetEnabled(IsEditing())
            DGVisa.DataSource = Lines
            DGVisa.DataBind()
            LBWordNum.Text = intCtrlAcmWordNum & If(intDefAcmNo1 > 0, "-" & intDefAcmNo1, "")
            LBTotal.Text = Format(GetAllActVisaMoney, "#,0")
        End Sub

        ''' <summary>Replaces the re-sign's lines with the ones shown (unit, plan and outlay of the case's lines), within the page's transaction.</summary>
        Public Sub SaveData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            DeleteData(comtmp, trtmp)
            For Each dr As DataRow In Lines.Rows
                MsDbFun.Exec(trtmp, "INSERT INTO actVisa1 (acmYear, acmNo, acmNo1, acvNo, acvBgtDepCode, acvPlanCode, codCodeVer, oulOutlayCode, acvMemo, acvMoney, acmNoPrv)" & _
                             " SELECT acmYear, acmNo, @p2, acvNo, acvBgtDepCode, acvPlanCode, codCodeVer, oulOutlayCode, @p4, @p5, @p6 FROM actVisa" & _
                             " WHERE acmYear=@p0 AND acmNo=@p1 AND acvNo=@p3", intDefYear, intDefAcmNo, intDefAcmNo1, dr("acvNo"), dr("acvMemo"), dr("acvMoney"), intDefAcmNoPrv)
            Next
        End Sub

        Public Sub DeleteData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            MsDbFun.Exec(trtmp, "DELETE FROM actVisa1 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2", intDefYear, intDefAcmNo, intDefAcmNo1)
        End Sub
    End Class
End Namespace
