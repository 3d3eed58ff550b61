Imports System.Data
Imports ToolsFun

Namespace DB.BasicData.DAT
    ''' <summary>Code lists (units, account kinds, budget sources, business units, plans) as Code / Name tables.</summary>
    Public Class BasicDataDT

        ''' <summary>Units valid on objDate (all dates when Nothing); strDepCode keeps only that unit.</summary>
        Public Shared Function GetDepDT(Optional ByVal strDepKind As String = Nothing, Optional ByVal strDepCode As String = Nothing, _
                                        Optional ByVal strDepName As String = Nothing, Optional ByVal objDate As Object = Nothing, _
                                        Optional ByVal intLevel As Integer = 0, Optional ByVal bolShowStop As Boolean = False, _
                                        Optional ByVal cn As Object = Nothing, Optional ByVal tr As Object = Nothing) As DataTable
            ' WHERE 1=1 lets each optional filter below begin with AND, whether or not an earlier
            ' filter was added.
            Dim strSql As String = "SELECT dptCode AS Code, dptName AS Name FROM codDepartName WHERE 1=1"
            Dim values As New ArrayList
            ' Each filter writes its placeholder as @p plus the count of values so far, then adds
            ' the value, so the numbers match MsDbFun's positional binding: with a code and a
            ' date, the code is @p0 and the date @p1; with only a date, the date is @p0.
            If Not String.IsNullOrEmpty(strDepCode) Then
                strSql &= " AND dptCode=@p" & values.Count : values.Add(strDepCode)
            End If
            If Not IsNothing(objDate) AndAlso objDate & "" <> "" Then
                ' One value serves both bounds; a NULL start or stop date leaves that side open,
                ' and a Nothing or empty objDate skips the date filter entirely.
                strSql &= " AND (dptStartDate IS NULL OR dptStartDate<=@p" & values.Count & ") AND (dptStopDate IS NULL OR dptStopDate>=@p" & values.Count & ")"
                ' CDate throws when objDate is text that cannot be read as a date.
                values.Add(CDate(objDate))
            End If
            Return MsDbFun.Query(Nothing, strSql & " ORDER BY dptCode", values.ToArray)
        End Function

        Public Shared Function GetAccKindDT() As DataTable
            Return MsDbFun.Query(Nothing, "SELECT ackCode AS Code, ackName AS Name FROM codAccKind ORDER BY ackCode")
        End Function

        Public Shared Function GetBgtSourceDT(Optional ByVal strCode As String = Nothing, Optional ByVal intYear As Integer = 0) As DataTable
            ' An empty strCode makes @p1='' true and returns every source of the year; intYear
            ' left at 0 matches only rows stored with year 0.
            Return MsDbFun.Query(Nothing, "SELECT bgsCode AS Code, bgsName AS Name FROM codBgtSource WHERE bgsYear=@p0 AND (@p1='' OR bgsCode=@p1) ORDER BY bgsCode", intYear, strCode & "")
        End Function

        Public Shared Function GetBizNameDT(Optional ByVal strCode As String = Nothing, Optional ByVal intYear As Integer = 0) As DataTable
            ' Nothing for strCode becomes "" through the concatenation, which switches the code
            ' filter off.
            Return MsDbFun.Query(Nothing, "SELECT bizCode AS Code, bizName AS Name FROM codBizName WHERE bizYear=@p0 AND (@p1='' OR bizCode=@p1) ORDER BY bizCode", intYear, strCode & "")
        End Function

        Public Shared Function GetPlanDT(Optional ByVal strCode As String = Nothing, Optional ByVal intYear As Integer = 0, Optional ByVal strAckCode As String = Nothing, _
                                         Optional ByVal strBgsCode As String = Nothing, Optional ByVal intLevel As Integer = 0) As DataTable
            Return MsDbFun.Query(Nothing, "SELECT plnCode AS Code, plnName AS Name FROM codPlan WHERE plnYear=@p0 AND (@p1='' OR plnCode=@p1) ORDER BY plnCode", intYear, strCode & "")
        End Function
    End Class
End Namespace
