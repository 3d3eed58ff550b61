Imports System.Data
Imports ToolsFun

Namespace DB.LSBAct.DAT
    ''' <summary>
    ''' Outlay code lookups filtered by the budget lines (bgtBudget) that use each code.
    ''' </summary>
    Public Class BaseCodeDT

        ''' <summary>
        ''' Outlay codes that a unit has budget lines for (all units when strDepCode is empty),
        ''' selected with the caller's select list over the outlay table aliased A.
        ''' </summary>
        Public Shared Function GetDepPlanOutlayDT(ByVal strSelect As String, Optional ByVal strCodeVer As String = Nothing, Optional ByVal strDepCode As String = Nothing, _
                                                  Optional ByVal strOulCode As String = Nothing, Optional ByVal strPlanCode As String = Nothing, _
                                                  Optional ByVal objP6 As Object = Nothing, Optional ByVal objP7 As Object = Nothing, _
                                                  Optional ByVal strSep As String = ":", Optional ByVal bolP9 As Boolean = False, _
                                                  Optional ByVal intLevel As Integer = 0, Optional ByVal objP11 As Object = Nothing, _
                                                  Optional ByVal objP12 As Object = Nothing, Optional ByVal bolP13 As Boolean = False) As DataTable
            ' strSelect is inserted as written and must name codOutlay columns through alias A;
            ' EXISTS yields each outlay row once however many budget lines match, and an empty
            ' unit, plan or outlay value turns its filter off.
            Dim strSql As String = "SELECT " & strSelect & " FROM codOutlay A WHERE EXISTS (SELECT * FROM bgtBudget B" & _
                " WHERE B.codCodeVer=A.codCodeVer AND B.oulOutlayCode=A.oulOutlayCode AND (@p0='' OR B.bgtDepCode=@p0) AND (@p1='' OR B.plnCode=@p1))" & _
                " AND (@p2='' OR A.oulOutlayCode=@p2)"
            ' The code version goes into the text as an integer; text that is not a number makes
            ' CInt throw before the query runs.
            If Not String.IsNullOrEmpty(strCodeVer) Then strSql &= " AND A.codCodeVer=" & CInt(strCodeVer)
            ' Values follow @p order (unit, plan, outlay); appending "" turns Nothing into the
            ' empty text the SQL tests for.
            Return MsDbFun.Query(Nothing, strSql, strDepCode & "", strPlanCode & "", strOulCode & "")
        End Function
    End Class
End Namespace
