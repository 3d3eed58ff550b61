' Stand-in for another subsystem's page that hands duty pay (Extra), short travel (STrl) or travel (Travel) records
' over to the payment page FrmCaseOther (or, with ?page=FrmCysalinOther, the other payment page),
' which is not part of this program: it lists the year's records none of whose detail rows is paid
' yet, puts "unitYear=..&unitkey='k1','k2'&unitmoney=.." for the ticked ones into Session under a
' name and opens that page's menu entry of the kind with sName=<name>.
Imports System.Data
Imports System.Web.UI.WebControls
Imports ToolsFun

Namespace HandOver
    Public Class HandOverOtherPage
        Inherits System.Web.UI.Page

        Protected WithEvents DDLKind As DropDownList
        Protected WithEvents CBLRecord As CheckBoxList
        Protected WithEvents BtnSend As Button

        ' The kind's record and detail tables (travel has only its rows, a record being the rows of one acpExtNo).
        Private Function Tables() As String()
            Select Case DDLKind.SelectedValue
                Case "Extra" : Return {"actPayExtra", "actPayDtlExtra"}
                Case "Travel" : Return {"(SELECT acmYear, acpExtNo, MIN(apdName) AS acpExtMemo, SUM(apdMoney) AS acpExtMoney FROM actPayDtlTrl GROUP BY acmYear, acpExtNo)", "actPayDtlTrl"}
                Case Else : Return {"actPayExtraTrl", "actPayDtlExtraTrl"}
            End Select
        End Function

        Private Sub ShowRecords()
            Dim t() As String = Tables()
            WebDDListFun.SetItems(CBLRecord, MsDbFun.Query(Nothing, "SELECT E.acpExtNo, E.acpExtNo+' '+E.acpExtMemo+' '+LTRIM(STR(E.acpExtMoney)) FROM " & t(0) & " E" & _
                " WHERE E.acmYear=@p0 AND NOT EXISTS (SELECT * FROM " & t(1) & " D WHERE D.acmYear=E.acmYear AND D.acpExtNo=E.acpExtNo AND D.acmNo IS NOT NULL)" & _
                " ORDER BY E.acpExtNo", CInt(Session("Default_Year"))))
        End Sub

        Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
            If Not IsPostBack Then ShowRecords()
        End Sub

        Private Sub DDLKind_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLKind.SelectedIndexChanged
            ShowRecords()
        End Sub

        Private Sub BtnSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSend.Click
            Dim lstKeys As New List(Of String)
            For Each li As ListItem In CBLRecord.Items
                If li.Selected Then lstKeys.Add(li.Value)
            Next
            If lstKeys.Count = 0 Then Return
            Dim intYear As Integer = CInt(Session("Default_Year"))
            Dim lstPars As New List(Of String)
            For i As Integer = 1 To lstKeys.Count
                lstPars.Add("@p" & i)
            Next
            Dim lstVals As New List(Of Object) From {intYear}
            lstVals.AddRange(lstKeys)
            Dim dblMoney As Double = Val(MsDbFun.Scalar(Nothing, "SELECT SUM(acpExtMoney) FROM " & Tables()(0) & " E WHERE acmYear=@p0 AND acpExtNo IN (" & _
                                                         String.Join(", ", lstPars) & ")", lstVals.ToArray()) & "")
            Session("OtherUnitData") = "unitYear=" & intYear & "&unitkey='" & String.Join("','", lstKeys) & "'&unitmoney=" & dblMoney
            Dim strPage As String = If(Request.QueryString("page") = "FrmCysalinOther", "FrmCysalinOther", "FrmCaseOther")
            Dim objMenu As Object = MsDbFun.Scalar(Nothing, "SELECT MIN(PK_MnuNo) FROM sysMenu WHERE mnuUrl=@p1 AND mnuMode LIKE @p0", _
                                                   "%AcmKidNum=" & DDLKind.SelectedValue & "&%", strPage & ".aspx")
            Response.Redirect("~/src/" & strPage & ".aspx?MenuID=" & objMenu & "&sName=OtherUnitData")
        End Sub
    End Class
End Namespace
