Imports System.Data
Imports System.Data.SqlClient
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
        Inherits UCVisaLines

        Public Event GetAcmMarkDate(ByRef strAcmMarkDate As String)
        Public Event GetSuppliemtAcmNo(ByRef intAcmNo As Integer)
        Public Event GetTopWordNum(ByRef strTopWordNum As String)
        Public Event GetAcmWordNum()

        ''' <summary>The budget unit a new case starts with.</summary>
        Public strCtrlBgtDepNo As String = ""
        Public bolCtrlShowNextYearFlag As Boolean

        Public Sub New()
            ID = "UCActVisa"
        End Sub

        ''' <summary>The case's budget unit.</summary>
        Public ReadOnly Property GetBgtDep As String
            Get
                Return DDLBgtDep.SelectedValue
            End Get
        End Property

        ''' <summary>Chooses the budget unit by code, listing it under the name when it is not listed.</summary>
        Public WriteOnly Property SetBgtDep(ByVal strDepName As String) As String
            Set(ByVal value As String)
                SetBgtDepCode(value, strDepName)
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

        Protected Overrides Function LoadLines() As DataTable
            Return MsDbFun.Query(Nothing, "SELECT V.acvPlanCode, V.codCodeVer, V.oulOutlayCode, O.oulOutlayName AS OulName, V.acvMemo, V.acvMoney, V.acvBgtDepCode" & _
                " FROM actVisa V LEFT JOIN codOutlay O ON O.codCodeVer=V.codCodeVer AND O.oulOutlayCode=V.oulOutlayCode" & _
                " WHERE V.acmYear=@p0 AND V.acmNo=@p1 ORDER BY V.acvNo", intDefYear, intDefAcmNo)
        End Function

        Public Overrides Sub AddData()
            MyBase.AddData()
            SetBgtDep("") = strCtrlBgtDepNo
        End Sub

        Private Sub UCActVisa_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            ShowLines()
            If Not IsEditing() Then SetBgtDep("") = If(Lines.Rows.Count > 0, Lines.Rows(0)("acvBgtDepCode") & "", strCtrlBgtDepNo & "")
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
