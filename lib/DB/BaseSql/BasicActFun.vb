Imports System.Data.SqlClient
Imports ToolsFun

Namespace DB.BaseSql.DAT
    ''' <summary>Numbers of the cases.</summary>
    Public Class BasicActFun

        ''' <summary>The next 動支編號 of the year: the ROC year followed by a five-digit serial ("11500001").</summary>
        Public Shared Function GetNewAcmWordNum(ByVal objP1 As Object, ByVal objP2 As Object, ByVal intP3 As Integer, ByVal objP4 As Object, _
                                                ByVal objP5 As Object, ByVal intYear As Integer, Optional ByVal intP7 As Integer = 0, _
                                                Optional ByVal objP8 As Object = Nothing, Optional ByVal objP9 As Object = Nothing) As String
            Dim strMax As String = MsDbFun.Scalar(Nothing, "SELECT MAX(acmWordNum) FROM actMain WHERE acmYear=@p0 AND acmWordNum LIKE @p1", intYear, intYear & "_____") & ""
            Return intYear & Format(CInt(Val(Mid(strMax, CStr(intYear).Length + 1))) + 1, "00000")
        End Function

        ''' <summary>
        ''' Checks, within the saving transaction, the money the work unit has on the 動支編號: the
        ''' case's and its re-signs' money of that unit together may not fall below 0 (a re-sign may
        ''' take money back, not more than there is). Throws with the message otherwise.
        ''' </summary>
        Public Shared Sub ChkWorkDepMoney(ByVal intYear As Integer, ByVal strAcmWordNum As String, ByVal strWorkUnitNo As String, _
                                          Optional ByVal cn As SqlConnection = Nothing, Optional ByVal cmd As SqlCommand = Nothing, _
                                          Optional ByVal tr As SqlTransaction = Nothing)
            Dim dblMoney As Double = Val(MsDbFun.Scalar(tr, "SELECT ISNULL((SELECT SUM(acmMoney) FROM actMain WHERE acmYear=@p0 AND acmWordNum=@p1 AND acmWorkUnitNo=@p2),0)" & _
                " + ISNULL((SELECT SUM(acmMoney) FROM actMain1 WHERE acmYear=@p0 AND acmWordNum=@p1 AND acmWorkUnitNo=@p2),0)", intYear, strAcmWordNum & "", strWorkUnitNo & "") & "")
            If dblMoney < 0 Then Throw New ApplicationException("動支編號 " & strAcmWordNum & " 承辦單位的動支金額合計(" & Format(dblMoney, "#,0") & ")不可小於 0。")
        End Sub
    End Class

    ''' <summary>Checks on the budget data of a case.</summary>
    Public Class BudgetDT

        ''' <summary>
        ''' Checks that no other case of the year carries the case's 動支編號 (numbers are drawn
        ''' outside the saving transaction); with bolRenew it gives the case a new number when one
        ''' does. Returns the number the case has.
        ''' </summary>
        Public Shared Function ChkWordNum(ByVal strAcmWordNum As String, ByVal strP2 As String, ByVal objP3 As Object, ByVal objP4 As Object, _
                                          ByVal intP5 As Integer, ByVal objP6 As Object, ByVal objP7 As Object, ByVal intYear As Integer, _
                                          ByVal intAcmNo As Integer, Optional ByVal bolRenew As Boolean = False, _
                                          Optional ByVal objP11 As Object = Nothing, Optional ByVal objP12 As Object = Nothing) As String
            Dim intOthers As Integer = CInt(MsDbFun.Scalar(Nothing, "SELECT COUNT(*) FROM actMain WHERE acmYear=@p0 AND acmWordNum=@p1 AND acmNo<>@p2", intYear, strAcmWordNum & "", intAcmNo))
            If intOthers = 0 OrElse Not bolRenew Then Return strAcmWordNum
            Dim strNew As String = BasicActFun.GetNewAcmWordNum(Nothing, Nothing, 0, Nothing, Nothing, intYear)
            MsDbFun.Exec(Nothing, "UPDATE actMain SET acmWordNum=@p0 WHERE acmYear=@p1 AND acmNo=@p2", strNew, intYear, intAcmNo)
            Return strNew
        End Function
    End Class
End Namespace
