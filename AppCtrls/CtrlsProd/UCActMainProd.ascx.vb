Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Web.UI.WebControls
Imports DB.Base.BIZ
Imports ToolsFun

Namespace AppCtrls
    ''' <summary>
    ''' The case's procurement row (actMainProd, acmNo1 = 0, or a re-sign's): original budget, quotation, the firms
    ''' (taken from the product lines through GetAcmProdFac) and the secretary's confirmation (asked
    ''' from the page through GetCBStatus when saving, shown on the page through SetQuotFlag).
    ''' </summary>
    Public Class UCActMainProd
        Inherits UCSubForm

        Protected WithEvents TBBgtMoney As TextBox
        Protected WithEvents TBQuotDate As TextBox
        Protected WithEvents TBQuotMoney As TextBox
        Protected WithEvents LBFac As Label

        Public Event GetAcmProdFac()
        Public Event GetCBStatus(ByRef strQuot As String, ByRef strUserName As String, ByRef strDateTime As String)
        ''' <summary>
        ''' The values are passed ByRef, but PreRender does not read them back after raising the
        ''' event.
        ''' </summary>
        Public Event SetQuotFlag(ByRef strQuot As String, ByRef strUserName As String, ByRef strDateTime As String, ByRef strPassMemo As String, ByRef dblPassMoney As Double)

        ''' <summary>
        ''' SaveData writes these four as they stand after the GetAcmProdFac handlers run. Appending
        ''' "" turns Nothing into an empty string.
        ''' </summary>
        Public strAcmProdFac1 As String = ""
        Public strAcmProdFac2 As String = ""
        Public strAcmProdFac3 As String = ""
        Public strAcmProdFac As String = ""
        Public strCtrlModFlag As String

        Public Sub New()
            ID = "UCActMainProd"
        End Sub


        ''' <summary>The quotation date as typed (ROC).</summary>
        Public ReadOnly Property GetAcmQuotDate As String
            Get
                Return TBQuotDate.Text.Trim()
            End Get
        End Property

        Protected Overrides Sub SetEnabled(ByVal bolEnabled As Boolean)
            TBBgtMoney.Enabled = bolEnabled : TBQuotDate.Enabled = bolEnabled : TBQuotMoney.Enabled = bolEnabled
        End Sub

        Public Sub AddData()
            TBBgtMoney.Text = "" : TBQuotDate.Text = "" : TBQuotMoney.Text = "" : LBFac.Text = ""
            SetEnabled(True)
        End Sub

        Private Sub UCActMainProd_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            ' Raised first so the page can set SetDefAcmNo1 to the re-sign chosen now, before the
            ' row is read.
            RaiseEvent GetCurrentAcmNo1Val()
            SetEnabled(IsEditing())
            ' While editing, the boxes keep their posted values and nothing is reloaded.
            If IsEditing() Then Return
            ' CONVERT style 111 returns the date as yyyy/mm/dd text, which BaseBiz.WDateToCDate
            ' then turns into the shown date.
            Dim dt As DataTable = MsDbFun.Query(Nothing, "SELECT acmProdBgtMoney, CONVERT(varchar, acmQuotDate, 111) AS acmQuotDate, acmQuotMoney, acmProdFac1, acmProdFac2," & _
                " acmProdFac3, acmProdFac, acmProdAssFlag, acmProdAssUser, acmProdAssDate, acmProdAssMemo FROM actMainProd WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2", intDefYear, intDefAcmNo, intDefAcmNo1)
            ' With no saved row, a new row of DBNull values is used, so every box shows empty and
            ' the confirmation flag is "0".
            Dim dr As DataRow = If(dt.Rows.Count > 0, dt.Rows(0), dt.NewRow())
            TBBgtMoney.Text = If(IsDBNull(dr("acmProdBgtMoney")), "", Format(dr("acmProdBgtMoney"), "#,0"))
            TBQuotDate.Text = BaseBiz.WDateToCDate(dr("acmQuotDate") & "")
            TBQuotMoney.Text = If(IsDBNull(dr("acmQuotMoney")), "", Format(dr("acmQuotMoney"), "#,0"))
            ' The three firms are joined by spaces and trimmed, and the winning firm is added in
            ' brackets when set. Firms "A", "" and "C" with winner "C" give "A  C（得標：C）", keeping
            ' the two inner spaces.
            LBFac.Text = String.Join(" ", New String() {dr("acmProdFac1") & "", dr("acmProdFac2") & "", dr("acmProdFac3") & ""}).Trim() & _
                If(dr("acmProdFac") & "" = "", "", "（得標：" & dr("acmProdFac") & "）")
            ' The secretary's confirmation is shown by the page's check box.
            Dim strQuot As String = If(dr("acmProdAssFlag") & "" = "1", "1", "0")
            Dim strUser As String = If(strQuot = "1", dr("acmProdAssUser") & "", "")
            ' Formatted with the invariant culture so the slashes and colons do not follow the
            ' server's culture settings.
            Dim strDateTime As String = If(IsDBNull(dr("acmProdAssDate")), "", CDate(dr("acmProdAssDate")).ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture))
            Dim strMemo As String = dr("acmProdAssMemo") & ""
            ' A NULL quotation amount becomes 0.
            Dim dblMoney As Double = Val(dr("acmQuotMoney") & "")
            RaiseEvent SetQuotFlag(strQuot, strUser, strDateTime, strMemo, dblMoney)
        End Sub

        ''' <summary>Writes the case's procurement row, within the page's transaction.</summary>
        Public Sub SaveData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            RaiseEvent GetAcmProdFac()
            ' These defaults stand when no handler is attached: not confirmed, no user and no
            ' time.
            Dim strQuot As String = "0", strUser As String = "", strDateTime As String = ""
            RaiseEvent GetCBStatus(strQuot, strUser, strDateTime)
            Dim d As Date, objAssDate As Object = Nothing
            ' A confirmed row keeps the page's time when it parses, and a confirmed row without a
            ' parsable time takes the current time. An unconfirmed row leaves both the time and
            ' the user as Nothing, which is written as NULL.
            If strQuot = "1" AndAlso Date.TryParse(strDateTime, d) Then objAssDate = d
            If strQuot = "1" AndAlso objAssDate Is Nothing Then objAssDate = Date.Now
            ' The row is replaced whole: it is deleted, then inserted again from the boxes and
            ' fields.
            DeleteData(comtmp, trtmp)
            ' @p12 is intDefAcmNo1, which is passed as the last argument but placed third in
            ' VALUES. The other parameters follow the argument order.
            MsDbFun.Exec(trtmp, "INSERT INTO actMainProd (acmYear, acmNo, acmNo1, acmProdBgtMoney, acmQuotDate, acmQuotMoney, acmProdFac1, acmProdFac2, acmProdFac3," & _
                         " acmProdFac, acmProdAssFlag, acmProdAssUser, acmProdAssDate) VALUES (@p0, @p1, @p12, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)", _
                         intDefYear, intDefAcmNo, Money(TBBgtMoney.Text), WebDateFun.StrToDate(TBQuotDate.Text), Money(TBQuotMoney.Text), _
                         strAcmProdFac1 & "", strAcmProdFac2 & "", strAcmProdFac3 & "", strAcmProdFac & "", strQuot, If(strQuot = "1", strUser, Nothing), objAssDate, intDefAcmNo1)
        End Sub

        ' A typed amount, or Nothing (NULL) when the box is empty.
        Private Function Money(ByVal strText As String) As Object
            If strText.Trim() = "" Then Return Nothing
            ' Commas are removed before Val, so "12,500" gives 12500.
            Return Val(Replace(strText, ",", ""))
        End Function

        Public Sub DeleteData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            ' Keyed on year, case and re-sign, the same key PreRender reads by. SaveData calls
            ' this before inserting.
            MsDbFun.Exec(trtmp, "DELETE FROM actMainProd WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2", intDefYear, intDefAcmNo, intDefAcmNo1)
        End Sub

        ' The re-sign page: the re-sign whose row is shown and written (0, the default, is the case itself),
        ' and the event asking the page for the re-sign chosen now.
        Private intDefAcmNo1 As Integer
        Public Event GetCurrentAcmNo1Val()
        Public WriteOnly Property SetDefAcmNo1 As Integer
            Set(ByVal value As Integer)
                intDefAcmNo1 = value
            End Set
        End Property
    End Class
End Namespace
