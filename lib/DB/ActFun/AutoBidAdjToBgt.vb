Imports System.Collections
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient
Imports BL.ActBudgetCheck.Biz
Imports ToolsFun

Namespace DB.ActFun.DAT
    ''' <summary>
    ''' The leftover of a closed bid award given back to the budget (AutoBidLeftToBudget = 1): for each
    ''' line of the award (actVisa2), the approved money it covers less the awarded money, as rows of
    ''' gbgtBudget on the line's budget line in the accounting month of the case (or re-sign). All
    ''' members work within the caller's transaction (cn and cmd are not used).
    ''' </summary>
    Public Module AutoBidAdjToBgt

        ''' <summary>
        ''' The budget lines the leftovers of the case's (acmNo1 0) or re-sign's awards are on (award
        ''' intAcmNo2 only when above 0), added to slPrev when one is given: key "unit|plan|version|outlay",
        ''' value the row (bgtYear, bgtDepCode, plnCode, codCodeVer, oulOutlayCode) with the earliest month (bgtMonth).
        ''' </summary>
        Public Function GetOldAutoBidToBgtData(ByVal intYear As Integer, ByVal strAcmNo As String, ByVal intAcmNo1 As Integer, ByVal intAcmNo2 As Integer, _
                                               ByVal slPrev As SortedList, ByVal cn As SqlConnection, ByVal cmd As SqlCommand, ByVal tr As SqlTransaction) As SortedList
            Dim slLines As SortedList = If(slPrev, New SortedList)
            Dim dt As DataTable = MsDbFun.Query(tr, "SELECT bgtYear, bgtDepCode, plnCode, codCodeVer, oulOutlayCode, MIN(bgtMonth) AS bgtMonth FROM gbgtBudget" & _
                " WHERE bgtYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 AND (@p3<=0 OR acmNo2=@p3) GROUP BY bgtYear, bgtDepCode, plnCode, codCodeVer, oulOutlayCode", _
                intYear, CInt(Val(strAcmNo)), intAcmNo1, intAcmNo2)
            For Each dr As DataRow In dt.Rows
                Dim strKey As String = dr("bgtDepCode") & "|" & dr("plnCode") & "|" & dr("codCodeVer") & "|" & dr("oulOutlayCode")
                If Not slLines.ContainsKey(strKey) OrElse CInt(CType(slLines(strKey), DataRow)("bgtMonth")) > CInt(dr("bgtMonth")) Then slLines(strKey) = dr
            Next
            Return slLines
        End Function

        ''' <summary>Deletes the leftovers award intAcmNo2 of the case or re-sign gave back.</summary>
        Public Sub DeletegbgtBudget(ByVal intYear As Integer, ByVal strAcmNo As String, ByVal intAcmNo1 As Integer, ByVal intAcmNo2 As Integer, _
                                    ByVal cn As SqlConnection, ByVal cmd As SqlCommand, ByVal tr As SqlTransaction)
            MsDbFun.Exec(tr, "DELETE FROM gbgtBudget WHERE bgtYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 AND acmNo2=@p3", intYear, CInt(Val(strAcmNo)), intAcmNo1, intAcmNo2)
        End Sub

        ''' <summary>Gives the leftover of each line of award intAcmNo2 back to the budget when the award is closed (acmPassFlag "1").</summary>
        Public Sub SetBidToBgtData(ByVal intYear As Integer, ByVal strAcmNo As String, ByVal intAcmNo1 As Integer, ByVal intAcmNo2 As Integer, _
                                   ByVal cn As SqlConnection, ByVal cmd As SqlCommand, ByVal tr As SqlTransaction)
            MsDbFun.Exec(tr, "INSERT INTO gbgtBudget (bgtYear, acmNo, acmNo1, acmNo2, acvNo, bgtDepCode, plnCode, codCodeVer, oulOutlayCode, bgtMonth, gbgMoney)" & _
                " SELECT V.acmYear, V.acmNo, V.acmNo1, V.acmNo2, V.acvNo, V.acvBgtDepCode, V.acvPlanCode, V.codCodeVer, V.oulOutlayCode," & _
                " ISNULL(ISNULL(M1.acmMonth, M.acmMonth), 12), V.acvBgtMoney-V.acvMoney FROM actVisa2 V" & _
                " JOIN actMain2 B ON B.acmYear=V.acmYear AND B.acmNo=V.acmNo AND B.acmNo1=V.acmNo1 AND B.acmNo2=V.acmNo2" & _
                " JOIN actMain M ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & _
                " LEFT JOIN actMain1 M1 ON M1.acmYear=V.acmYear AND M1.acmNo=V.acmNo AND M1.acmNo1=V.acmNo1" & _
                " WHERE V.acmYear=@p0 AND V.acmNo=@p1 AND V.acmNo1=@p2 AND V.acmNo2=@p3 AND B.acmPassFlag='1' AND V.acvBgtMoney>V.acvMoney", _
                intYear, CInt(Val(strAcmNo)), intAcmNo1, intAcmNo2)
        End Sub

        ''' <summary>
        ''' Checks the budget lines of slLines (as GetOldAutoBidToBgtData gives them) with the budget
        ''' check, by month when CheckOverBudgetMonth is "1", else by year; throws its message when one is overspent.
        ''' </summary>
        Public Sub ChkOverBgtByBidToBgt(ByVal slLines As SortedList, ByVal intYear As Integer, ByVal cn As SqlConnection, ByVal cmd As SqlCommand, ByVal tr As SqlTransaction)
            If slLines Is Nothing OrElse slLines.Count = 0 Then Return
            Dim dt As DataTable = CType(slLines.GetByIndex(0), DataRow).Table.Clone()
            For Each dr As DataRow In slLines.Values
                dt.ImportRow(dr)
            Next
            Dim intType As EnumFun.ActBudgetCheckType = If(ConfigurationManager.AppSettings("CheckOverBudgetMonth") & "" = "1", _
                EnumFun.ActBudgetCheckType.ByMonth, EnumFun.ActBudgetCheckType.ByYear)
            ActCheckBudget.CheckOverBudget(dt, intType, cn, Nothing, tr)
        End Sub
    End Module
End Namespace
