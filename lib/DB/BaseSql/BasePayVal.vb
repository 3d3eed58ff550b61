Imports System.Data.SqlClient
Imports ToolsFun

Namespace DB.BaseSql.DAT
    ''' <summary>Numbers of the payments (actPay) of a case, and the money of the travel rows handed to one.</summary>
    Public Class BasePayVal

        ''' <summary>The pay no (in pay year intPayYear) of the automatic temporary payment of the case's re-sign intAcmNo1 (0: the case's own); 0 when there is none.</summary>
        Public Shared Function GetAutoTmpPayNoVal(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intPayYear As Integer, ByVal intAcmNo1 As Integer, _
                                                  Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tr As SqlTransaction = Nothing, _
                                                  Optional ByVal cn As SqlConnection = Nothing) As Integer
            Return CInt(MsDbFun.Scalar(tr, "SELECT ISNULL(MAX(acpPayNo),0) FROM actPay WHERE acmYear=@p0 AND acmNo=@p1 AND acpPayYear=@p2 AND ISNULL(acmNo1,0)=@p3" & _
                                       " AND acpAutoFlag='1'", intYear, intAcmNo, intPayYear, intAcmNo1))
        End Function

        ''' <summary>
        ''' The next pay no of the case in pay year intPayYear. Pay no 1 stays the case's own automatic
        ''' temporary payment (the case page writes it as 1), so the numbers given here start at 2.
        ''' </summary>
        Public Shared Function GetNewPayNoVal(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intPayYear As Integer, _
                                              Optional ByVal cmd As SqlCommand = Nothing, Optional ByVal tr As SqlTransaction = Nothing, _
                                              Optional ByVal cn As SqlConnection = Nothing) As Integer
            Return CInt(MsDbFun.Scalar(tr, "SELECT ISNULL(MAX(acpPayNo),1)+1 FROM actPay WHERE acmYear=@p0 AND acmNo=@p1 AND acpPayYear=@p2", intYear, intAcmNo, intPayYear))
        End Function

        ''' <summary>The total of the handed travel detail rows (actPayDtlTrl) of the year whose keys (acpExtNo) are listed; 0 when none is.</summary>
        Public Shared Function GetPayDtlTrlMoneyVal(ByVal intYear As Integer, ByVal lstKeys As List(Of String)) As Double
            If lstKeys.Count = 0 Then Return 0
            Dim lstVals As New List(Of Object) From {intYear}
            lstVals.AddRange(lstKeys)
            Return Val(MsDbFun.Scalar(Nothing, "SELECT SUM(apdMoney) FROM actPayDtlTrl WHERE acmYear=@p0 AND acpExtNo IN (" & _
                                      String.Join(", ", Enumerable.Range(1, lstKeys.Count).Select(Function(i) "@p" & i)) & ")", lstVals.ToArray()) & "")
        End Function
    End Class
End Namespace
