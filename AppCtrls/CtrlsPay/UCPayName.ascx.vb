Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun

Namespace AppCtrls
    ''' <summary>
    ''' The payees of a payment (actPayName): staff or firms of basPayName, each with the amount
    ''' paid to them. While the page adds or edits, the payees live in ViewState; otherwise the
    ''' control shows what is saved. It saves and deletes its rows within the transaction the page
    ''' hands it.
    ''' </summary>
    Public Class UCPayName
        Inherits System.Web.UI.UserControl

        Protected WithEvents DGPayName As DataGrid
        Protected WithEvents DDLPayKind As DropDownList
        Protected WithEvents DDLPayName As DropDownList
        Protected WithEvents TBPayMoney As TextBox
        Protected WithEvents BtnAddPayName As Button

        ''' <summary>
        ''' The page sets this directly. Only "add" and "edit" make IsEditing true; any other value,
        ''' the empty default included, shows the saved payees read-only and rereads them on every
        ''' render.
        ''' </summary>
        Public strWorkStatus As String = ""
        Public strCtrlModFlag As String
        Public intCtrlDefYear As Integer
        Public intCtrlDefMonth As Integer
        Public intCtrlAcmNo As Integer
        Public intCtrlAcmNo1 As Integer
        Public intCtrlAcpPayYear As Integer
        Public intCtrlAcpPayNo As Integer

        Public Sub New()
            ID = "UCPayName"
        End Sub

        Private Property Lines As DataTable
            Get
                ' The table is read from the database only when ViewState holds none, as on first
                ' use or after CancelData sets it to Nothing.
                If ViewState("PayNameDT") Is Nothing Then ViewState("PayNameDT") = LoadLines()
                Return CType(ViewState("PayNameDT"), DataTable)
            End Get
            Set(ByVal value As DataTable)
                ViewState("PayNameDT") = value
            End Set
        End Property

        Private Const KeyWhere As String = "acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 AND acpPayYear=@p3 AND acpPayNo=@p4"

        Private Function KeyValues(ByVal ParamArray objMore() As Object) As Object()
            ' The five key values always come first, so any extra values follow as @p5 onward. For
            ' example, SaveData's KeyValues(i, kind, code, name, money) gives apnNo = @p5 through
            ' apnMoney = @p9.
            Dim lstVals As New ArrayList From {intCtrlDefYear, intCtrlAcmNo, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo}
            lstVals.AddRange(objMore)
            Return lstVals.ToArray()
        End Function

        Private Function LoadLines() As DataTable
            ' Column order matters because BtnAddPayName_Click adds rows by position as kind,
            ' code, name, amount.
            Return MsDbFun.Query(Nothing, "SELECT payKind, payCode, payName, apnMoney FROM actPayName WHERE " & KeyWhere & " ORDER BY apnNo", KeyValues())
        End Function

        Private Function IsEditing() As Boolean
            Return strWorkStatus & "" = "add" OrElse strWorkStatus & "" = "edit"
        End Function

        Private Sub SetEnabled(ByVal bolEnabled As Boolean)
            For Each objCtrl As WebControl In New WebControl() {DDLPayKind, DDLPayName, TBPayMoney, BtnAddPayName}
                objCtrl.Enabled = bolEnabled
            Next
            ' Grid column 3 shows only while the inputs are open.
            DGPayName.Columns(3).Visible = bolEnabled
        End Sub

        Private Sub LoadDDLPayName()
            ' Lists the basPayName entries of the kind chosen in DDLPayKind, valued by payCode and
            ' shown by payName. This runs on the first load and again on each change of kind.
            WebDDListFun.SetItems(DDLPayName, MsDbFun.Query(Nothing, "SELECT payCode, payName FROM basPayName WHERE payKind=@p0 ORDER BY payCode", DDLPayKind.SelectedValue))
        End Sub

        Private Sub UCPayName_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            If Not IsPostBack Then LoadDDLPayName()
        End Sub

        Private Sub DDLPayKind_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DDLPayKind.SelectedIndexChanged
            LoadDDLPayName()
        End Sub

        Public Sub AddData()
            ' The query supplies the columns, and clearing the rows starts a new payment with no
            ' payees.
            Dim dt As DataTable = LoadLines()
            dt.Clear()
            Lines = dt
            SetEnabled(True)
        End Sub

        Public Sub EditData()
            SetEnabled(True)
        End Sub

        Public Sub CancelData()
            ' Dropping the table makes the next read of Lines load the saved payees again.
            Lines = Nothing
        End Sub

        Public Sub BtnAddStatus()
            SetEnabled(True)
        End Sub

        Private Sub BtnAddPayName_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnAddPayName.Click
            ' When no payee is listed for the chosen kind, nothing is added.
            If DDLPayName.SelectedItem Is Nothing Then Return
            Dim dt As DataTable = Lines
            ' Commas are removed and Val reads the leading number, so "12,500" gives 12500 and
            ' text that is not a number gives 0.
            dt.Rows.Add(DDLPayKind.SelectedValue, DDLPayName.SelectedValue, DDLPayName.SelectedItem.Text, Val(Replace(TBPayMoney.Text, ",", "")))
            Lines = dt
            TBPayMoney.Text = ""
        End Sub

        Private Sub DGPayName_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles DGPayName.DeleteCommand
            Dim dt As DataTable = Lines
            ' The item index equals the row index because PreRender binds the grid straight to
            ' Lines in row order.
            dt.Rows.RemoveAt(e.Item.ItemIndex)
            Lines = dt
        End Sub

        Private Sub UCPayName_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            ' Outside add and edit, the saved rows are reread on every render, replacing whatever
            ' ViewState held.
            If Not IsEditing() Then Lines = LoadLines()
            SetEnabled(IsEditing())
            DGPayName.DataSource = Lines
            DGPayName.DataBind()
        End Sub

        ''' <summary>
        ''' Replaces the payment's payees with the ones shown, within the page's transaction, after
        ''' the payment is saved; throws with the message when they do not add up to its amount.
        ''' </summary>
        Public Sub SaveData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            Dim dblSum As Double = 0
            For Each dr As DataRow In Lines.Rows
                dblSum += Val(dr("apnMoney") & "")
            Next
            ' The amount is read through trtmp so that an amount saved earlier in the same
            ' transaction is seen. A missing row or a NULL amount gives 0.
            Dim dblPayMoney As Double = Val(MsDbFun.Scalar(trtmp, "SELECT acpMoney FROM actPay WHERE acmYear=@p0 AND acmNo=@p1 AND acpPayYear=@p2 AND acpPayNo=@p3", _
                                                      intCtrlDefYear, intCtrlAcmNo, intCtrlAcpPayYear, intCtrlAcpPayNo) & "")
            ' An empty list passes whatever the amount; otherwise the sums must match exactly.
            ' Payees of 600 and 400 pass against 1000, while 600 and 300 throw with both totals
            ' formatted, before anything is deleted.
            If Lines.Rows.Count > 0 AndAlso dblSum <> dblPayMoney Then
                Throw New Exception("受款人金額合計(" & Format(dblSum, "#,0") & ")與報支金額(" & Format(dblPayMoney, "#,0") & ")不符。")
            End If
            ' Rows are replaced rather than updated, so apnNo is renumbered 1, 2, ... in the
            ' grid's order.
            DeleteData(comtmp, trtmp)
            Dim i As Integer = 0
            For Each dr As DataRow In Lines.Rows
                i += 1
                MsDbFun.Exec(trtmp, "INSERT INTO actPayName (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, apnNo, payKind, payCode, payName, apnMoney)" & _
                             " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)", KeyValues(i, dr("payKind"), dr("payCode"), dr("payName"), dr("apnMoney")))
            Next
        End Sub

        Public Sub DeleteData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            MsDbFun.Exec(trtmp, "DELETE FROM actPayName WHERE " & KeyWhere, KeyValues())
        End Sub
    End Class
End Namespace
