Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun

Namespace AppCtrls
    ''' <summary>
    ''' Product lines (請購品項) of a case, the amount they total and the firms that quoted. While the
    ''' page adds or edits, the lines live in ViewState; otherwise the control shows what is saved.
    ''' It saves and deletes its rows within the transaction the page hands it.
    ''' </summary>
    Public Class UCProdApply
        Inherits UCSubForm

        ''' <summary>
        ''' Column 4 of this grid shows only while editing; see SetEnabled.
        ''' </summary>
        Protected WithEvents DGProd As DataGrid
        Protected WithEvents TBName As TextBox
        Protected WithEvents TBQty As TextBox
        Protected WithEvents TBPrice As TextBox
        Protected WithEvents BtnAddItem As Button
        Protected WithEvents LBTotal As Label
        Protected WithEvents TBFac1 As TextBox
        Protected WithEvents TBFac2 As TextBox
        Protected WithEvents TBFac3 As TextBox
        Protected WithEvents TBFac As TextBox

        Private intDefPayYear As Integer
        Private strDefPayNo As String

        Public Sub New()
            ID = "UCProdApply"
        End Sub

        Public WriteOnly Property SetDefPayYear As Integer
            Set(ByVal value As Integer)
                intDefPayYear = value
            End Set
        End Property
        Public WriteOnly Property SetDefPayNo As String
            Set(ByVal value As String)
                strDefPayNo = value
            End Set
        End Property

        ''' <summary>
        ''' The four firm getters return the text boxes as typed, without trimming.
        ''' </summary>
        Public ReadOnly Property GetAcmProdFac1 As String
            Get
                Return TBFac1.Text
            End Get
        End Property
        Public ReadOnly Property GetAcmProdFac2 As String
            Get
                Return TBFac2.Text
            End Get
        End Property
        Public ReadOnly Property GetAcmProdFac3 As String
            Get
                Return TBFac3.Text
            End Get
        End Property
        Public ReadOnly Property GetAcmProdFac As String
            Get
                Return TBFac.Text
            End Get
        End Property

        ''' <summary>The lines' total amount.</summary>
        Public ReadOnly Property GetProdTotalMoney As Double
            Get
                ' Reading Lines here may load the saved lines when ViewState holds none.
                Dim dblSum As Double = 0
                For Each dr As DataRow In Lines.Rows
                    dblSum += Val(dr("apdMoney") & "")
                Next
                Return dblSum
            End Get
        End Property

        ' The lines being shown or edited (ViewState), read from the database when there are none yet.
        Private Property Lines As DataTable
            Get
                ' ViewState keeps the lines across postbacks while editing. CancelData clears it,
                ' so the next read loads the saved lines.
                If ViewState("ProdDT") Is Nothing Then ViewState("ProdDT") = LoadLines()
                Return CType(ViewState("ProdDT"), DataTable)
            End Get
            Set(ByVal value As DataTable)
                ViewState("ProdDT") = value
            End Set
        End Property

        Private Function LoadLines() As DataTable
            ' Column order matters because BtnAddItem_Click adds rows by position as name,
            ' quantity, price, amount.
            Return MsDbFun.Query(Nothing, "SELECT apdName, apdQty, apdPrice, apdMoney FROM actMainProdDtl WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 ORDER BY apdNo", intDefYear, intDefAcmNo, intDefAcmNo1)
        End Function

        Protected Overrides Sub SetEnabled(ByVal bolEnabled As Boolean)
            For Each objCtrl As WebControl In New WebControl() {TBName, TBQty, TBPrice, BtnAddItem, TBFac1, TBFac2, TBFac3, TBFac}
                objCtrl.Enabled = bolEnabled
            Next
            DGProd.Columns(4).Visible = bolEnabled
        End Sub

        Public Sub AddData()
            ' The query supplies the columns; the rows and the firm boxes are then cleared for a
            ' new case.
            Dim dt As DataTable = LoadLines()
            dt.Clear()
            Lines = dt
            TBFac1.Text = "" : TBFac2.Text = "" : TBFac3.Text = "" : TBFac.Text = ""
            SetEnabled(True)
        End Sub

        Public Overrides Sub CancelData()
            ' This only drops the held lines. Unlike the base method it does not close the inputs;
            ' PreRender then sets them from the work status.
            Lines = Nothing
        End Sub

        Private Sub BtnAddItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnAddItem.Click
            Dim dt As DataTable = Lines
            ' Commas are removed and Val reads the leading number, so text that is not a number
            ' gives 0. An empty name is accepted.
            Dim dblQty As Double = Val(Replace(TBQty.Text, ",", "")), dblPrice As Double = Val(Replace(TBPrice.Text, ",", ""))
            ' The amount is quantity times price, rounded by Math.Round, which rounds halves to
            ' the even whole number. For example, 3 × 1250.5 = 3751.5 gives 3752, and 1 × 2.5
            ' gives 2.
            dt.Rows.Add(TBName.Text.Trim(), dblQty, dblPrice, Math.Round(dblQty * dblPrice))
            Lines = dt
            TBName.Text = "" : TBQty.Text = "" : TBPrice.Text = ""
        End Sub

        Private Sub DGProd_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles DGProd.DeleteCommand
            Dim dt As DataTable = Lines
            ' The item index equals the row index because PreRender binds the grid straight to
            ' Lines in row order.
            dt.Rows.RemoveAt(e.Item.ItemIndex)
            Lines = dt
        End Sub

        Private Sub UCProdApply_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            If Not IsEditing() Then
                ' Outside editing, both the lines and the firms are reread from the database on
                ' every render.
                Lines = LoadLines()
                Dim dt As DataTable = MsDbFun.Query(Nothing, "SELECT acmProdFac1, acmProdFac2, acmProdFac3, acmProdFac FROM actMainProd WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2", intDefYear, intDefAcmNo, intDefAcmNo1)
                Dim objFac() As TextBox = {TBFac1, TBFac2, TBFac3, TBFac}
                For i As Integer = 0 To 3
                    ' Query column i fills box i: firms 1 to 3, then the winner. With no
                    ' actMainProd row, all four boxes are emptied.
                    objFac(i).Text = If(dt.Rows.Count > 0, dt.Rows(0)(i) & "", "")
                Next
            End If
            SetEnabled(IsEditing())
            DGProd.DataSource = Lines
            DGProd.DataBind()
            ' The total is summed from Lines, so amounts of 3752 and 2 show as 3,754.
            LBTotal.Text = Format(GetProdTotalMoney, "#,0")
        End Sub

        ''' <summary>Replaces the case's lines with the ones shown, within the page's transaction.</summary>
        Public Sub SaveData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            ' The lines are deleted and then inserted again, so apdNo is renumbered 1, 2, ... in
            ' the grid's order.
            DeleteData(comtmp, trtmp)
            Dim i As Integer = 0
            For Each dr As DataRow In Lines.Rows
                i += 1
                ' @p7 is intDefAcmNo1, which is passed as the last argument but placed third in
                ' VALUES.
                MsDbFun.Exec(trtmp, "INSERT INTO actMainProdDtl (acmYear, acmNo, acmNo1, apdNo, apdName, apdQty, apdPrice, apdMoney) VALUES (@p0, @p1, @p7, @p2, @p3, @p4, @p5, @p6)", _
                             intDefYear, intDefAcmNo, i, dr("apdName"), dr("apdQty"), dr("apdPrice"), dr("apdMoney"), intDefAcmNo1)
            Next
        End Sub

        Public Sub DeleteData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            ' Removes every line of the case or re-sign, under the same key that LoadLines reads
            ' by.
            MsDbFun.Exec(trtmp, "DELETE FROM actMainProdDtl WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2", intDefYear, intDefAcmNo, intDefAcmNo1)
        End Sub

        ' The re-sign page: the re-sign whose lines are shown and written (0, the default, is the case itself).
        Private intDefAcmNo1 As Integer
        ''' <summary>
        ''' Set by the page before PreRender and SaveData. It selects the rows in every query of
        ''' this control.
        ''' </summary>
        Public WriteOnly Property SetDefAcmNo1 As Integer
            Set(ByVal value As Integer)
                intDefAcmNo1 = value
            End Set
        End Property
    End Class
End Namespace
