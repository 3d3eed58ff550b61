Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports ToolsFun

Namespace AppCtrls
    ''' <summary>
    ''' The lines of a bid award (actVisa2): each awards an amount on one line (acvNo) of the case
    ''' (actVisa) or of its re-sign (actVisa1), whose unit, plan and outlay it takes, and covers the
    ''' approved money of that line the row's other awards do not cover (acvBgtMoney). While the page
    ''' adds or edits, the lines live in ViewState; otherwise the control shows the saved lines of the
    ''' award the page names when the control asks (GetCurrentAcmNo2Val). It saves and deletes its rows
    ''' within the page's transaction. The events are Shared (see UCActMain2).
    ''' </summary>
    Public Class UCActVisa2
        Inherits UCVisaLines

        ' The approved lines of the case (acmNo1 0) and of its re-signs.
        Private Const ApprovedLines As String = "(SELECT acmYear, acmNo, 0 AS acmNo1, acvNo, acvBgtDepCode, acvPlanCode, codCodeVer, oulOutlayCode, acvMemo, acvMoney, acmNoPrv" & _
            " FROM actVisa UNION ALL SELECT acmYear, acmNo, acmNo1, acvNo, acvBgtDepCode, acvPlanCode, codCodeVer, oulOutlayCode, acvMemo, acvMoney, acmNoPrv FROM actVisa1)"

        Public Delegate Sub AcmMarkDateHandler(ByRef strAcmMarkDate As String)

        Public Shared Custom Event GetCurrentAcmNo2Val As Action
            AddHandler(ByVal value As Action)
                Attach("UCActVisa2.GetCurrentAcmNo2Val", value)
            End AddHandler
            RemoveHandler(ByVal value As Action)
                Detach("UCActVisa2.GetCurrentAcmNo2Val", value)
            End RemoveHandler
            RaiseEvent()
                CType(Handlers("UCActVisa2.GetCurrentAcmNo2Val"), Action)?.Invoke()
            End RaiseEvent
        End Event

        Public Shared Custom Event SetBtnStatusByVisaMoneyLeft As Action(Of Boolean, Boolean, Boolean)
            AddHandler(ByVal value As Action(Of Boolean, Boolean, Boolean))
                Attach("UCActVisa2.SetBtnStatusByVisaMoneyLeft", value)
            End AddHandler
            RemoveHandler(ByVal value As Action(Of Boolean, Boolean, Boolean))
                Detach("UCActVisa2.SetBtnStatusByVisaMoneyLeft", value)
            End RemoveHandler
            RaiseEvent(ByVal bolAdd As Boolean, ByVal bolEdit As Boolean, ByVal bolDelete As Boolean)
                CType(Handlers("UCActVisa2.SetBtnStatusByVisaMoneyLeft"), Action(Of Boolean, Boolean, Boolean))?.Invoke(bolAdd, bolEdit, bolDelete)
            End RaiseEvent
        End Event

        Public Shared Custom Event GetAcmMarkDate As AcmMarkDateHandler
            AddHandler(ByVal value As AcmMarkDateHandler)
                Attach("UCActVisa2.GetAcmMarkDate", value)
            End AddHandler
            RemoveHandler(ByVal value As AcmMarkDateHandler)
                Detach("UCActVisa2.GetAcmMarkDate", value)
            End RemoveHandler
            RaiseEvent(ByRef strAcmMarkDate As String)
                CType(Handlers("UCActVisa2.GetAcmMarkDate"), AcmMarkDateHandler)?.Invoke(strAcmMarkDate)
            End RaiseEvent
        End Event

        Public strCtrlStageFlag As String
        Public bolCtrlShowNextYearFlag As Boolean
        Private intDefAcmNoPrv, intDefAcmNo1, intDefAcmNo2 As Integer

        Public Sub New()
            ID = "UCActVisa2"
        End Sub

        ''' <summary>The case the award hangs under (the lines keep their approved line's acmNoPrv).</summary>
        Public WriteOnly Property SetDefAcmNoPrv As Integer
            Set(ByVal value As Integer)
                intDefAcmNoPrv = value
            End Set
        End Property
        ''' <summary>The re-sign the award is under; 0 for the case itself.</summary>
        Public WriteOnly Property SetDefAcmNo1 As Integer
            Set(ByVal value As Integer)
                intDefAcmNo1 = value
            End Set
        End Property
        Public WriteOnly Property SetDefAcmNo2 As Integer
            Set(ByVal value As Integer)
                intDefAcmNo2 = value
            End Set
        End Property

        ''' <summary>The lines' total awarded amount.</summary>
        Public ReadOnly Property GetAllActVisaMoney As Double
            Get
                Return TotalMoney()
            End Get
        End Property

        ''' <summary>Whether the case's (or re-sign's) lines have approved money no award covers yet.</summary>
        Public ReadOnly Property bolAllowAddFlag As Boolean
            Get
                Return LeftLines(Nothing, 0).Select("LeftMoney>0").Length > 0
            End Get
        End Property

        ''' <summary>Keeps the lines entered (after a save that failed), so the user goes on with them.</summary>
        Public Sub SaveList1Data()
            Lines = Lines
        End Sub

        Protected Overrides Function LoadLines() As DataTable
            Return MsDbFun.Query(Nothing, "SELECT V.acvNo, V.acvPlanCode, O.oulOutlayName AS OulName, V.acvMemo, ISNULL(V.acvBgtMoney, V.acvMoney) AS acvBgtMoney, V.acvMoney" & _
                " FROM actVisa2 V LEFT JOIN codOutlay O ON O.codCodeVer=V.codCodeVer AND O.oulOutlayCode=V.oulOutlayCode" & _
                " WHERE V.acmYear=@p0 AND V.acmNo=@p1 AND V.acmNo1=@p2 AND V.acmNo2=@p3 ORDER BY V.acvNo", intDefYear, intDefAcmNo, intDefAcmNo1, intDefAcmNo2)
        End Function

        ' The approved lines with the money the row's awards other than intAcmNo2 do not cover (LeftMoney), within the transaction when one is given.
        Private Function LeftLines(ByVal tr As SqlTransaction, ByVal intAcmNo2 As Integer) As DataTable
            Return MsDbFun.Query(tr, "SELECT A.acvNo, A.acvPlanCode, O.oulOutlayName AS OulName, A.acvMemo, A.acvMoney - ISNULL((SELECT SUM(ISNULL(B.acvBgtMoney, B.acvMoney))" & _
                " FROM actVisa2 B WHERE B.acmYear=A.acmYear AND B.acmNo=A.acmNo AND B.acmNo1=A.acmNo1 AND B.acvNo=A.acvNo AND B.acmNo2<>@p3), 0) AS LeftMoney" & _
                " FROM " & ApprovedLines & " A LEFT JOIN codOutlay O ON O.codCodeVer=A.codCodeVer AND O.oulOutlayCode=A.oulOutlayCode" & _
                " WHERE A.acmYear=@p0 AND A.acmNo=@p1 AND A.acmNo1=@p2 ORDER BY A.acvNo", intDefYear, intDefAcmNo, intDefAcmNo1, intAcmNo2)
        End Function

        ' The lines an amount can be awarded on: value acvNo, text "no plan outlay memo left".
        Private Sub FillLeftLines()
            DDLLine.Items.Clear()
            For Each dr As DataRow In LeftLines(Nothing, intDefAcmNo2).Select("LeftMoney>0", "acvNo")
                DDLLine.Items.Add(New ListItem(dr("acvNo") & " " & dr("acvPlanCode") & " " & dr("OulName") & " " & dr("acvMemo") & " " & Format(dr("LeftMoney"), "#,0"), dr("acvNo").ToString()))
            Next
        End Sub

        Public Overrides Sub EditData()
            FillLeftLines()
            MyBase.EditData()
        End Sub

        ' The amount awarded on the chosen line, covering its money left.
        Protected Overrides Function NewLine() As Object()
            Dim drLeft() As DataRow = LeftLines(Nothing, intDefAcmNo2).Select("acvNo=" & CInt(Val(DDLLine.SelectedValue)))
            If drLeft.Length = 0 Then Return Nothing
            Return {drLeft(0)("acvNo"), drLeft(0)("acvPlanCode"), drLeft(0)("OulName"), drLeft(0)("acvMemo"), drLeft(0)("LeftMoney"), Val(Replace(TBAcvMoney.Text, ",", ""))}
        End Function

        Private Sub UCActVisa2_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
            RaiseEvent GetCurrentAcmNo2Val()
            ShowLines()
            LBWordNum.Text = intCtrlAcmWordNum & If(intDefAcmNo1 > 0, "-" & intDefAcmNo1, "")
            If Not IsEditing() Then RaiseEvent SetBtnStatusByVisaMoneyLeft(Not bolAllowAddFlag, False, False)
        End Sub

        ''' <summary>
        ''' Replaces the award's lines with the ones shown, each covering the money its approved line has
        ''' left; refuses an amount above that money. Within the page's transaction.
        ''' </summary>
        Public Sub SaveData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            DeleteData(comtmp, trtmp)
            Dim dtLeft As DataTable = LeftLines(trtmp, intDefAcmNo2)
            For Each dr As DataRow In Lines.Rows
                Dim drLeft() As DataRow = dtLeft.Select("acvNo=" & dr("acvNo"))
                Dim dblLeft As Double = If(drLeft.Length = 0, 0, Val(drLeft(0)("LeftMoney") & ""))
                If Val(dr("acvMoney") & "") > dblLeft Then
                    Throw New ApplicationException("原簽證 " & dr("acvNo") & " 的決標金額(" & Format(Val(dr("acvMoney") & ""), "#,0") & ")不可大於核定金額餘額(" & Format(dblLeft, "#,0") & ")。")
                End If
                MsDbFun.Exec(trtmp, "INSERT INTO actVisa2 (acmYear, acmNo, acmNo1, acmNo2, acvNo, acvBgtDepCode, acvPlanCode, codCodeVer, oulOutlayCode, acvMemo, acvMoney, acvBgtMoney, acmNoPrv)" & _
                             " SELECT acmYear, acmNo, acmNo1, @p3, acvNo, acvBgtDepCode, acvPlanCode, codCodeVer, oulOutlayCode, acvMemo, @p5, @p6, acmNoPrv FROM " & ApprovedLines & _
                             " A WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 AND acvNo=@p4", intDefYear, intDefAcmNo, intDefAcmNo1, intDefAcmNo2, dr("acvNo"), dr("acvMoney"), dblLeft)
            Next
        End Sub

        Public Sub DeleteData(Optional ByVal comtmp As SqlCommand = Nothing, Optional ByVal trtmp As SqlTransaction = Nothing)
            MsDbFun.Exec(trtmp, "DELETE FROM actVisa2 WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 AND acmNo2=@p3", intDefYear, intDefAcmNo, intDefAcmNo1, intDefAcmNo2)
        End Sub
    End Class
End Namespace
