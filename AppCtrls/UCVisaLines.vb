Imports System.Data
Imports System.Web.UI.WebControls
Imports DB.BasicData.DAT
Imports ToolsFun

Namespace AppCtrls
    ''' <summary>
    ''' The budget-line sub-forms (UCActVisa, UCActPayVisa, UCActVisa1, UCActVisa2): a grid of lines
    ''' (DGVisa, its last column Delete) that live in ViewState while the page adds or edits and are
    ''' otherwise the saved ones (LoadLines); BtnAddVisa adds the line the inputs give (NewLine). The
    ''' derived control's markup provides the controls; those it lacks stay Nothing: a budget unit,
    ''' plan and outlay (DDLBgtDep, DDLPlan, DDLOul) or a line of the case to add to (DDLLine), a memo
    ''' (TBAcvMemo) and the total (LBTotal).
    ''' </summary>
    Public MustInherit Class UCVisaLines
        Inherits UCSubForm

        Protected WithEvents LBWordNum As Label
        Protected WithEvents LBTotal As Label
        Protected WithEvents DDLBgtDep As DropDownList
        Protected WithEvents DGVisa As DataGrid
        Protected WithEvents DDLPlan As DropDownList
        Protected WithEvents DDLOul As DropDownList
        Protected WithEvents DDLLine As DropDownList
        Protected WithEvents TBAcvMemo As TextBox
        Protected WithEvents TBAcvMoney As TextBox
        Protected WithEvents BtnAddVisa As Button

        ''' <summary>The word number shown.</summary>
        Public intCtrlAcmWordNum As String = ""
        Public strCtrlAcmKidNum As String
        Public strCtrlModFlag As String

        ' The saved lines, with the grid's columns and acvMoney.
        Protected MustOverride Function LoadLines() As DataTable

        Protected Property Lines As DataTable
            Get
                If ViewState("VisaDT") Is Nothing Then ViewState("VisaDT") = LoadLines()
                Return CType(ViewState("VisaDT"), DataTable)
            End Get
            Set(ByVal value As DataTable)
                ViewState("VisaDT") = value
            End Set
        End Property

        ' The lines' total amount.
        Protected Function TotalMoney() As Double
            Dim dblSum As Double = 0
            For Each dr As DataRow In Lines.Rows
                dblSum += Val(dr("acvMoney") & "")
            Next
            Return dblSum
        End Function

        Protected Overrides Sub SetEnabled(ByVal bolEnabled As Boolean)
            For Each objCtrl As WebControl In New WebControl() {DDLBgtDep, DDLPlan, DDLOul, DDLLine, TBAcvMemo, TBAcvMoney, BtnAddVisa}
                If objCtrl IsNot Nothing Then objCtrl.Enabled = bolEnabled
            Next
            DGVisa.Columns(DGVisa.Columns.Count - 1).Visible = bolEnabled
        End Sub

        Private Sub UCVisaLines_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            If IsPostBack OrElse DDLPlan Is Nothing Then Return
            WebDDListFun.SetItems(DDLBgtDep, BasicDataDT.GetDepDT(, , , Date.Today))
            WebDDListFun.SetItems(DDLPlan, BasicDataDT.GetPlanDT("", intDefYear))
            WebDDListFun.SetItems(DDLOul, DB.LSBAct.DAT.BasicData.GetOutlayDT(Nothing, intDefYear))
        End Sub

        Public Overridable Sub AddData()
            Dim dt As DataTable = LoadLines()
            dt.Clear()
            Lines = dt
            EditData()
        End Sub

        Public Overrides Sub CancelData()
            Lines = Nothing
        End Sub

        ' The line the inputs give, in LoadLines' columns (Nothing: none): here plan, outlay (code version, code, name), memo, amount, budget unit.
        Protected Overridable Function NewLine() As Object()
            Dim strOul() As String = (DDLOul.SelectedValue & ":").Split(":"c)
            Return {DDLPlan.SelectedValue, Val(strOul(0)), strOul(1), If(DDLOul.SelectedItem Is Nothing, "", DDLOul.SelectedItem.Text), _
                    TBAcvMemo.Text.Trim(), Val(Replace(TBAcvMoney.Text, ",", "")), DDLBgtDep.SelectedValue}
        End Function

        ' Adds the line; on the case's lines (DDLLine, acvNo first) a line chosen again replaces its amount, the lines kept in acvNo order.
        Private Sub BtnAddVisa_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnAddVisa.Click
            Dim objLine() As Object = NewLine()
            If objLine Is Nothing Then Return
            Dim dt As DataTable = Lines
            If DDLLine IsNot Nothing Then
                For Each dr As DataRow In dt.Select("acvNo=" & objLine(0))
                    dt.Rows.Remove(dr)
                Next
            End If
            dt.Rows.Add(objLine)
            If DDLLine IsNot Nothing Then
                dt.DefaultView.Sort = "acvNo"
                dt = dt.DefaultView.ToTable()
            End If
            Lines = dt
            If TBAcvMemo IsNot Nothing Then TBAcvMemo.Text = ""
            TBAcvMoney.Text = ""
        End Sub

        Private Sub DGVisa_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles DGVisa.DeleteCommand
            Dim dt As DataTable = Lines
            dt.Rows.RemoveAt(e.Item.ItemIndex)
            Lines = dt
        End Sub

        ' Outside add and edit the saved lines; then the grid, its Delete column and inputs (open while editing) and the total.
        Protected Sub ShowLines()
            If Not IsEditing() Then Lines = LoadLines()
            SetEnabled(IsEditing())
            DGVisa.DataSource = Lines
            DGVisa.DataBind()
            If LBTotal IsNot Nothing Then LBTotal.Text = Format(TotalMoney(), "#,0")
        End Sub

        ' Chooses the budget unit by code, listing it under the name when it is not listed.
        Protected Sub SetBgtDepCode(ByVal strCode As String, ByVal strDepName As String)
            If DDLBgtDep.Items.FindByValue(strCode) Is Nothing Then DDLBgtDep.Items.Add(New ListItem(strDepName, strCode))
            DDLBgtDep.SelectedIndex = WebDDListFun.FindIdx(DDLBgtDep.Items, strCode)
        End Sub
    End Class
End Namespace
