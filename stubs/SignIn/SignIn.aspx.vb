' Stand-in for the portal's sign-in, which is not part of this program: choose a user of the
' seed data; it fills the Session keys the pages read from that user's rows and lists the menu
' entries as links to the pages.
Imports System.Data
Imports System.Web.UI.WebControls
Imports ToolsFun

Namespace SignIn
    Public Class SignInPage
        Inherits System.Web.UI.Page

        Protected WithEvents DDLUser As DropDownList
        Protected WithEvents BtnSignIn As Button
        Protected WithEvents LBUser As Label
        Protected WithEvents RPMenu As Repeater

        Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
            If Not IsPostBack Then
                WebDDListFun.SetItems(DDLUser, MsDbFun.Query(Nothing, "SELECT usrSysNo, usrNo+' '+usrName FROM sysUser ORDER BY usrSysNo"))
                ShowMenu()
            End If
        End Sub

        Private Sub BtnSignIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSignIn.Click
            Dim dr As DataRow = MsDbFun.Query(Nothing, "SELECT U.usrSysNo, U.usrNo, U.usrName, U.dptCode, U.usrRankNo, U.teaCode, U.usrLevel, D.dptName, D.dptLockDate, T.teaName" & _
                " FROM sysUser U JOIN codDepartName D ON D.dptCode=U.dptCode LEFT JOIN codTeam T ON T.teaCode=U.teaCode WHERE U.usrSysNo=@p0", CInt(DDLUser.SelectedValue)).Rows(0)
            Session("Default_Year") = Today.Year - 1911
            Session("Default_Month") = Today.Month
            Session("Default_UnitNo") = dr("dptCode") : Session("Login_UnitNo") = dr("dptCode")
            Session("Default_UnitName") = dr("dptName") : Session("Login_UnitName") = dr("dptName")
            Session("Default_UserNo") = dr("usrNo") : Session("Login_UserNo") = dr("usrNo")
            Session("Default_UserName") = dr("usrName") : Session("Login_UserName") = dr("usrName")
            Session("Default_RankNo") = dr("usrRankNo") & ""
            Session("default_TeamNo") = dr("teaCode") & ""
            Session("default_TeamName") = dr("teaName") & ""
            Session("default_Level") = dr("usrLevel")
            Session("default_UserSysNo") = dr("usrSysNo")
            Session("LockDate") = If(IsDBNull(dr("dptLockDate")), "", Format(dr("dptLockDate"), "yyyy/MM/dd"))
            ShowMenu()
        End Sub

        Private Sub ShowMenu()
            LBUser.Text = Session("Default_UserName") & ""
            RPMenu.DataSource = MsDbFun.Query(Nothing, "SELECT PK_MnuNo, mnuName, mnuUrl FROM sysMenu ORDER BY PK_MnuNo")
            RPMenu.DataBind()
        End Sub
    End Class
End Namespace
