Imports System.Data
Imports System.Web.UI
Imports ToolsFun

Namespace DB.LSBAct.DAT
    Public Class BasicData

        ''' <summary>
        ''' Ends the request with a message when the session has no signed-in user (it expired or the
        ''' page was opened without signing in).
        ''' </summary>
        Public Shared Sub CheckSession(ByVal objPage As Page, ByVal objUserName As Object, Optional ByVal objSysCode As Object = Nothing)
            If objUserName & "" <> "" Then Return
            WebMsgFun.Show("連線已逾時或尚未登入，請重新登入。")
            objPage.Response.End()
        End Sub

        ''' <summary>
        ''' Outlay codes of the code version in use in the year (with strPlanCode, those the plan has budget lines
        ''' for in the year): Code "version:code", Name "code   name".
        ''' </summary>
        Public Shared Function GetOutlayDT(Optional ByVal strPlanCode As String = Nothing, Optional ByVal intYear As Integer = 0, Optional ByVal strDate As String = Nothing, _
                                           Optional ByVal strOulCode As String = Nothing, Optional ByVal strCodeVer As String = Nothing, _
                                           Optional ByVal objP6 As Object = Nothing, Optional ByVal objP7 As Object = Nothing, _
                                           Optional ByVal intLevel As Integer = 0, Optional ByVal strSep As String = ":", _
                                           Optional ByVal bolP10 As Boolean = True, Optional ByVal objP11 As Object = Nothing, _
                                           Optional ByVal objP12 As Object = Nothing) As DataTable
            Dim strSql As String = "SELECT LTRIM(STR(codCodeVer))+@p0+oulOutlayCode AS Code, oulOutlayCode+'   '+oulOutlayName AS Name FROM codOutlay" & _
                " WHERE @p1 BETWEEN oulBeginYear AND oulEndYear AND (@p2='' OR oulOutlayCode=@p2) AND (@p3='' OR EXISTS (SELECT * FROM bgtBudget B" & _
                " WHERE B.bgtYear=@p1 AND B.plnCode=@p3 AND B.codCodeVer=codOutlay.codCodeVer AND B.oulOutlayCode=codOutlay.oulOutlayCode))"
            If Not String.IsNullOrEmpty(strCodeVer) Then strSql &= " AND codCodeVer=" & CInt(strCodeVer)
            Return MsDbFun.Query(Nothing, strSql & " ORDER BY oulOutlayCode", strSep, intYear, strOulCode & "", strPlanCode & "")
        End Function
    End Class
End Namespace
