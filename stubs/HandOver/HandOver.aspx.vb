' Stand-in for another subsystem's page that hands a transfer record (actMainTrl) over to the case
' page, which is not part of this program: it shows the year's first transfer record not yet
' linked to a case and cross-posts txt_acmNo, txt_TotalMoney, txt_acmTrlNo and txt_acmTrlMemo to
' FrmCaseApply (the clerk's menu entry), which opens Add with them.
Imports System.Data
Imports System.Web.UI.WebControls
Imports ToolsFun

Namespace HandOver
    Public Class HandOverPage
        Inherits System.Web.UI.Page

        Protected WithEvents txt_acmNo As TextBox
        Protected WithEvents txt_acmTrlNo As TextBox
        Protected WithEvents txt_TotalMoney As TextBox
        Protected WithEvents txt_acmTrlMemo As TextBox
        Protected WithEvents BtnSend As Button

        Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
            BtnSend.PostBackUrl = "~/src/FrmCaseApply.aspx?MenuID=" & MsDbFun.Scalar(Nothing, "SELECT MIN(PK_MnuNo) FROM sysMenu WHERE mnuUrl='FrmCaseApply.aspx'")
            If IsPostBack Then Return
            Dim dt As DataTable = MsDbFun.Query(Nothing, "SELECT acmTrlNo, acmTrlMoney, acmTrlMemo FROM actMainTrl WHERE acmYear=@p0 AND acmNo IS NULL ORDER BY acmTrlNo", CInt(Session("Default_Year")))
            If dt.Rows.Count = 0 Then Return
            txt_acmTrlNo.Text = dt.Rows(0)("acmTrlNo") & ""
            txt_TotalMoney.Text = Format(dt.Rows(0)("acmTrlMoney"), "#,0")
            txt_acmTrlMemo.Text = dt.Rows(0)("acmTrlMemo") & ""
        End Sub
    End Class
End Namespace
