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
        Inherits UCVisaLines

        Public Event GetCurrentAcmNo1Val()
        Public Event SetBtnStatusByVisaMoneyLeft(ByVal bolAdd As Boolean, ByVal bolEdit As Boolean, ByVal bolDelete As Boolean)
        Public Event GetAcmMarkDate(ByRef strAcmMarkDate As String)

        Public strCtrlStageFlag As String
        Public bolCtrlShowNextYearFlag As Boolean
        Private intDefAcmNoPrv, intDefAcmNo1 As Integer

        Public Sub New()
            ID = "UCActVisa1"
        End Sub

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
                Return TotalMoney()
            End Get
        End Property

        ''' <summary>Forgets the lines kept in ViewState, so the saved ones are read again.</summary>
        Public Sub ClearVSOutlayDT()
            Lines = Nothing
        End Sub

        ''' <summary>Keeps the lines entered (after a save that failed), so the user goes on with them.</summary>
        Public Sub SaveList1Data()
            Lines = Lines
        End Sub

        Protected Overrides Function LoadLines() As DataTable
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

        Public Overrides Sub EditData()
            FillCaseLines()
            MyBase.EditData()
        End Sub

        ' The amount on the chosen line of the case, with its plan and outlay.
        Protected Overrides Function NewLine() As Object()
            Dim drCase() As DataRow = CaseLines().Select("acvNo=" & CInt(Val(DDLLine.SelectedValue)))
            If drCase.Length = 0 Then Return Nothing
            Return {drCase(0)("acvNo"), drCase(0)("acvPlanCode"), drCase(0)("OulName"), TBAcvMemo.Text.Trim(), Val(Replace(TBAcvMoney.Text, ",", ""))}
        End Function

        Private Sub UCActVisa1_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            RaiseEvent GetCurrentAcmNo1Val()
            ShowLines()
            LBWordNum.Text = intCtrlAcmWordNum & If(intDefAcmNo1 > 0, "-" & intDefAcmNo1, "")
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
