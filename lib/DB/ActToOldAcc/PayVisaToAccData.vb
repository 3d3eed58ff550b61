Imports System.Data.SqlClient
Imports ToolsFun

Namespace DB.ActToOldAcc.BIZ
    ''' <summary>
    ''' The approved payments' budget-visa lines as the old accounting system takes them
    ''' (SentVisaDataToAccSys=1): each month has one disbursement order (撥款單, accExch), and the
    ''' lines sent under it (accExchVisa), where the old system later notes its voucher number or
    ''' that petty cash paid them.
    ''' </summary>
    Public Class PayVisaToAccData

        ''' <summary>Removes a payment's lines sent to the old accounting system, within the caller's transaction if one is given.</summary>
        Public Shared Sub DeleteAccVisaData(ByVal intYear As Integer, ByVal intAcmNo As Integer, Optional ByVal intAcmNo1 As Integer = 0, _
                                            Optional ByVal intAcmNo2 As Integer = 0, Optional ByVal intPayYear As Integer = 0, _
                                            Optional ByVal intPayNo As Integer = 1, Optional ByVal objP7 As Object = Nothing, _
                                            Optional ByVal objP8 As Object = Nothing, Optional ByVal cmd As SqlCommand = Nothing, _
                                            Optional ByVal cn As SqlConnection = Nothing, Optional ByVal tr As SqlTransaction = Nothing)
            MsDbFun.Exec(tr, "DELETE FROM accExchVisa WHERE acmYear=@p0 AND acmNo=@p1 AND acmNo1=@p2 AND acpPayYear=@p3 AND acpPayNo=@p4", _
                         intYear, intAcmNo, intAcmNo1, intPayYear, intPayNo)
        End Sub

        ''' <summary>
        ''' Sends an approved payment's lines to the old accounting system under this month's
        ''' disbursement order of the pay year, starting that order when the month has none yet.
        ''' Returns the order's number.
        ''' </summary>
        Public Shared Function ChkAccExchNo(ByVal intYear As Integer, ByVal intAcmNo As Integer, ByVal intAcmNo1 As Integer, ByVal intAcmNo2 As Integer, _
                                            ByVal objP5 As Object, ByVal objP6 As Object, ByVal objP7 As Object, ByVal intPayYear As Integer, _
                                            ByVal intPayNo As Integer, ByVal objP10 As Object, ByVal objP11 As Object, ByVal objP12 As Object, _
                                            ByVal objP13 As Object, ByVal objP14 As Object, Optional ByVal cmd As SqlCommand = Nothing, _
                                            Optional ByVal cn As SqlConnection = Nothing, Optional ByVal tr As SqlTransaction = Nothing, _
                                            Optional ByVal objP18 As Object = Nothing) As Integer
            Dim intMonth As Integer = Date.Today.Month
            Dim objNo As Object = MsDbFun.Scalar(tr, "SELECT MAX(accExchNo) FROM accExch WHERE accYear=@p0 AND accMonth=@p1", intPayYear, intMonth)
            Dim intExchNo As Integer
            If objNo Is Nothing OrElse IsDBNull(objNo) Then
                intExchNo = MsDbFun.GetDbTableYearInc("accExch", "accYear", intPayYear, "accExchNo", 1, False, Nothing, tr)
                MsDbFun.Exec(tr, "INSERT INTO accExch (accYear, accExchNo, accMonth, accExchDate) VALUES (@p0, @p1, @p2, GETDATE())", intPayYear, intExchNo, intMonth)
            Else
                intExchNo = CInt(objNo)
            End If
            MsDbFun.Exec(tr, "INSERT INTO accExchVisa (accYear, accExchNo, acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acvNo, acvBgtDepCode, acvPlanCode," & _
                         " codCodeVer, oulOutlayCode, acvMemo, acvMoney) SELECT @p0, @p1, acmYear, acmNo, @p4, acpPayYear, acpPayNo, acvNo, acvBgtDepCode, acvPlanCode," & _
                         " codCodeVer, oulOutlayCode, acvMemo, acvMoney FROM actPayVisa WHERE acmYear=@p2 AND acmNo=@p3 AND acpPayYear=@p0 AND acpPayNo=@p5", _
                         intPayYear, intExchNo, intYear, intAcmNo, intAcmNo1, intPayNo)
            Return intExchNo
        End Function
    End Class
End Namespace
