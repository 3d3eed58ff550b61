Imports System.Data
Imports System.Data.SqlClient
Imports ToolsFun

' A budget line is a row group of bgtBudget: year, unit, plan, code version + outlay, with one
' amount per month, plus the leftovers of closed bid awards given back to it (gbgtBudget). What
' the line has used up to a month: the budget-visa lines (actVisa) of the cases of the year
' whose accounting month (actMain.acmMonth) is that month or earlier, the lines their re-signs
' add (actVisa1, by the re-sign's month actMain1.acmMonth), plus the payment lines (actPayVisa)
' of such cases that draw on no case's budget-visa lines (neither their own case's nor the prior
' case acmNoPrv names), so that a payment under a case is not counted twice.
' What it has left up to a month: its amounts of months 1 to that month less what it has used up
' to that month. By year the month is 12.
Namespace BL.ActBudgetCheck.Biz

    Public Class EnumFun
        ''' <summary>
        ''' How CheckOverBudget measures a line: ByMonth, PayMonthBudget, AccPass and OverBudgetMonth
        ''' up to the line's month (what has been used up to it against the amounts of months 1 to
        ''' it), ByYear, PayTotalBudget, Normal and OverBudget over the whole year.
        ''' </summary>
        Public Enum ActBudgetCheckType
            ByMonth
            ByYear
            PayMonthBudget
            PayTotalBudget
            AccPass
            Normal
            OverBudgetMonth
            OverBudget
        End Enum
    End Class

    ''' <summary>The budget lines a case's payment uses.</summary>
    Public Class ActDataFun

        ''' <summary>
        ''' The budget lines (bgtYear, bgtDepCode, plnCode, codCodeVer, oulOutlayCode) and the month
        ''' (bgtMonth, the case's accounting month) that payment intPayYear / intPayNo of the case
        ''' uses, read within the caller's transaction.
        ''' </summary>
        Public Shared Function GetActPayVisaDT(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intPayYear As Integer, ByVal intPayNo As Integer, _
                                               ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As DataTable
            Return MsDbFun.Query(tr, "SELECT DISTINCT V.acmYear AS bgtYear, V.acvBgtDepCode AS bgtDepCode, V.acvPlanCode AS plnCode, V.codCodeVer, V.oulOutlayCode," & _
                " ISNULL(M.acmMonth, 12) AS bgtMonth FROM actPayVisa V JOIN actMain M ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & _
                " WHERE V.acmYear=@p0 AND V.acmNo=@p1 AND V.acpPayYear=@p2 AND V.acpPayNo=@p3", intYear, intAcmNo, intPayYear, intPayNo)
        End Function

        ''' <summary>The same lines; bolP5 is not used.</summary>
        Public Shared Function GetActPayVisaDT(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intPayYear As Integer, ByVal intPayNo As Integer, _
                                               ByVal bolP5 As Boolean, ByVal cn As SqlConnection, ByVal tr As SqlTransaction) As DataTable
            Return GetActPayVisaDT(intYear, intAcmNo, intPayYear, intPayNo, cn, tr)
        End Function
    End Class

    Public Class DataTableFun
        ''' <summary>The table's rows without repeats.</summary>
        Public Shared Function GetDistinctDT(ByVal dt As DataTable) As DataTable
            Return dt.DefaultView.ToTable(True)
        End Function
    End Class

    Public Class ActCheckBudget

        ''' <summary>
        ''' Checks the budget lines of dt (columns as GetActPayVisaDT gives them) within the caller's
        ''' transaction and throws with the message when one has used more than it has (see the note
        ''' above): by month (ByMonth, PayMonthBudget, AccPass, OverBudgetMonth) up to each month
        ''' from the row's month to December, as spending in a month counts towards every later one;
        ''' by year (the other kinds) over the whole year. Returns True.
        ''' </summary>
        Public Shared Function CheckOverBudget(ByVal dt As DataTable, ByVal intType As EnumFun.ActBudgetCheckType, ByVal cn As SqlConnection, _
                                               Optional ByVal objP4 As Object = Nothing, Optional ByVal tr As SqlTransaction = Nothing) As Boolean
            Dim bolByMonth As Boolean = intType = EnumFun.ActBudgetCheckType.ByMonth OrElse intType = EnumFun.ActBudgetCheckType.PayMonthBudget OrElse _
                intType = EnumFun.ActBudgetCheckType.AccPass OrElse intType = EnumFun.ActBudgetCheckType.OverBudgetMonth
            Dim lstMsg As New List(Of String)
            For Each dr As DataRow In dt.Rows
                ' The line's amounts and the leftovers given back (B) and what it has used (U) by month.
                Dim dtMoney As DataTable = MsDbFun.Query(tr, "SELECT 'B' AS Kind, bgtMonth AS MonthNo, bgtMoney AS Amount FROM bgtBudget WHERE bgtYear=@p0 AND bgtDepCode=@p1" & _
                    " AND plnCode=@p2 AND codCodeVer=@p3 AND oulOutlayCode=@p4" & _
                    " UNION ALL SELECT 'B', bgtMonth, gbgMoney FROM gbgtBudget WHERE bgtYear=@p0 AND bgtDepCode=@p1 AND plnCode=@p2 AND codCodeVer=@p3 AND oulOutlayCode=@p4" & _
                    " UNION ALL SELECT 'U', ISNULL(M.acmMonth, 12), V.acvMoney FROM actVisa V JOIN actMain M ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & _
                    " WHERE V.acmYear=@p0 AND V.acvBgtDepCode=@p1 AND V.acvPlanCode=@p2 AND V.codCodeVer=@p3 AND V.oulOutlayCode=@p4" & _
                    " UNION ALL SELECT 'U', ISNULL(M.acmMonth, 12), V.acvMoney FROM actVisa1 V JOIN actMain1 M ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo AND M.acmNo1=V.acmNo1" & _
                    " WHERE V.acmYear=@p0 AND V.acvBgtDepCode=@p1 AND V.acvPlanCode=@p2 AND V.codCodeVer=@p3 AND V.oulOutlayCode=@p4" & _
                    " UNION ALL SELECT 'U', ISNULL(M.acmMonth, 12), V.acvMoney FROM actPayVisa V JOIN actMain M ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & _
                    " WHERE V.acmYear=@p0 AND V.acvBgtDepCode=@p1 AND V.acvPlanCode=@p2 AND V.codCodeVer=@p3 AND V.oulOutlayCode=@p4" & _
                    " AND NOT EXISTS (SELECT * FROM actVisa C WHERE C.acmYear=V.acmYear AND (C.acmNo=V.acmNo OR C.acmNo=V.acmNoPrv))", _
                    dr("bgtYear"), dr("bgtDepCode"), dr("plnCode"), dr("codCodeVer"), dr("oulOutlayCode"))
                For intMonth As Integer = If(bolByMonth, CInt(dr("bgtMonth")), 12) To 12
                    Dim dblBudget As Double = 0, dblUsed As Double = 0
                    For Each drMoney As DataRow In dtMoney.Rows
                        If CInt(drMoney("MonthNo")) > intMonth Then Continue For
                        If drMoney("Kind") & "" = "B" Then dblBudget += CDbl(drMoney("Amount")) Else dblUsed += CDbl(drMoney("Amount"))
                    Next
                    If dblUsed > dblBudget Then
                        lstMsg.Add(dr("bgtYear") & "年度 單位 " & dr("bgtDepCode") & " 計畫 " & dr("plnCode") & " 用途別 " & dr("oulOutlayCode") & _
                                   If(bolByMonth, " 截至 " & intMonth & " 月", " 全年") & "預算 " & Format(dblBudget, "#,0") & " 元，已用 " & Format(dblUsed, "#,0") & _
                                   " 元，超出 " & Format(dblUsed - dblBudget, "#,0") & " 元。")
                        Exit For
                    End If
                Next
            Next
            If lstMsg.Count > 0 Then Throw New Exception("預算不足，無法存檔：" & vbCrLf & String.Join(vbCrLf, lstMsg))
            Return True
        End Function
    End Class
End Namespace
