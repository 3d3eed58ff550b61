Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports DB.BasicData.DAT
Imports ToolsFun

Namespace AppCtrls
    ''' <summary>
    ''' The budget-visa lines (簽證, actVisa) of a case: one budget unit for the case, and per line a
    ''' plan, an outlay, a memo and an amount. While the page adds or edits, the lines live in
    ''' ViewState; otherwise the control shows what is saved. It asks the page for the word number
    ''' it shows, the prior (補) case's word number and acmNo through its events, and saves and
    ''' deletes its rows within the transaction the page hands it.
    ''' </summary>
    Public Class UCActVisa
        Inherits System.Web.UI.UserControl

        Protected WithEvents LBWordNum As Label
        Protected WithEvents DDLBgtDep As DropDownList
        Protected WithEvents DGVisa As DataGrid
        Protected WithEvents DDLPlan As DropDownList
        Protected WithEvents DDLOul As DropDownList
        Protected WithEvents TBAcvMemo As TextBox
        Protected WithEvents TBAcvMoney As TextBox
        Protected WithEvents BtnAddVisa As Button

        Public Event GetAcmMarkDate(ByRef strAcmMarkDate As String)
        Public Event GetSuppliemtAcmNo(ByRef intAcmNo As Integer)
        Public Event GetTopWordNum(ByRef strTopWordNum As String)
        Public Event GetAcmWordNum()

        ''' <summary>The word number shown, set by the page when the control raises GetAcmWordNum.</summary>
        Public intCtrlAcmWordNum As String = ""
        Public strCtrlAcmKidNum As String
        Public strCtrlModFlag As String
        ''' <summary>The budget unit a new case starts with.</summary>
        Public strCtrlBgtDepNo As String = ""
        Public bolCtrlShowNextYearFlag As Boolean
        Private strWorkStatus As String = ""
        Private intDefYear, intDefMonth, intDefAcmNo As Integer

        Public Sub New()
            ID = "UCActVisa"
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

        ''' <summary>The case's budget unit.</summary>
        Public ReadOnly Property GetBgtDep As String
            Get
                Return DDLBgtDep.SelectedValue
            End Get
        End Property

        ''' <summary>Chooses the budget unit by code, listing it under the name when it is not listed.</summary>
        Public WriteOnly Property SetBgtDep(ByVal strDepName As String) As String
            Set(ByVal value As String)
                If DDLBgtDep.Items.FindByValue(value) Is Nothing Then DDLBgtDep.Items.Add(New ListItem(strDepName, value))
                DDLBgtDep.SelectedIndex = WebDDListFun.FindIdx(DDLBgtDep.Items, value)
            End Set
        End Property

        Public ReadOnly Property GetGrid2Cnt As Integer
            Get
                Return Lines.Rows.Count
            End Get
        End Property

        Public Sub SetGrid2Money(ByVal intIndex As Integer, ByVal dblMoney As Double)
            Dim dt As DataTable = Lines
            dt.Rows(intIndex)("acvMoney") = dblMoney
            Lines = dt
        End Sub

        ''' <summary>Forgets the lines kept in ViewState, so the saved ones are read again.</summary>
        Public Sub ClearVSOutlayDT(ByVal intIndex As Integer)
            Lines = Nothing
        End Sub

        Private Property Lines As DataTable
            Get
                If ViewState("VisaDT") Is Nothing Then ViewState("VisaDT") = LoadLines()
                Return CType(ViewState("VisaDT"), DataTable)
            End Get
            Set(ByVal value As DataTable)
                ViewState("VisaDT") = value
            End Set
        End Property

        Private Function LoadLines() As DataTable
            Return MsDbFun.Query(Nothing, "SELECT V.acvPlanCode, V.codCodeVer, V.oulOutlayCode, O.oulOutlayName AS OulName, V.acvMemo, V.acvMoney, V.acvBgtDepCode" & _
                " FROM actVisa V LEFT JOIN codOutlay O ON O.codCodeVer=V.codCodeVer AND O.oulOutlayCode=V.oulOutlayCode" & _
                " WHERE V.acmYear=@p0 AND V.acmNo=@p1 ORDER BY V.acvNo", intDefYear, intDefAcmNo)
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

        Private Sub UCActVisa_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            If Not IsPostBack Then
                WebDDListFun.SetItems(DDLBgtDep, BasicDataDT.GetDepDT(, , , Date.Today))
                WebDDListFun.SetItems(DDLPlan, BasicDataDT.GetPlanDT("", intDefYear))
                WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BasicData.GetOutlayDT(Nothing, intDefYear))
            End If
        End Sub

        Public Sub AddData()
            Dim dt As DataTable = LoadLines()
            dt.Clear()
            Lines = dt
            SetBgtDep("") = strCtrlBgtDepNo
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

        Private Sub UCActVisa_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            If Not IsEditing() Then
                Lines = LoadLines()
                SetBgtDep("") = If(Lines.Rows.Count > 0, Lines.Rows(0)("acvBgtDepCode") & "", strCtrlBgtDepNo & "")
            End If
            SetEnabled(IsEditing())
            DGVisa.DataSource = Lines
            DGVisa.DataBind()
            RaiseEvent GetAcmWordNum()
            Dim strTop As String = ""
            RaiseEvent GetTopWordNum(strTop)
            LBWordNum.Text = intCtrlAcmWordNum & If(strTop & "" = "", "", "（補原動支編號 " & strTop & "）")
        End Sub

        ''' <summary>Replaces the case's lines with the ones shown (budget unit and prior case from the page), within the page's transaction.</summary>
        Public Sub SaveData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            Dim intAcmNoPrv As Integer = 0
            RaiseEvent GetSuppliemtAcmNo(intAcmNoPrv)
            DeleteData(comtmp, trtmp)
            Dim i As Integer = 0
            For Each dr As DataRow In Lines.Rows
                i += 1
                MsDbFun.Exec(trtmp, "INSERT INTO actVisa (acmYear, acmNo, acvNo, acvBgtDepCode, acvPlanCode, codCodeVer, oulOutlayCode, acvMemo, acvMoney, acmNoPrv)" & _
                             " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)", intDefYear, intDefAcmNo, i, GetBgtDep, dr("acvPlanCode"), _
                             dr("codCodeVer"), dr("oulOutlayCode"), dr("acvMemo"), dr("acvMoney"), intAcmNoPrv)
            Next
        End Sub

        Public Sub DeleteData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            MsDbFun.Exec(trtmp, "DELETE FROM actVisa WHERE acmYear=@p0 AND acmNo=@p1", intDefYear, intDefAcmNo)
        End Sub
    End Class
End Namespace
