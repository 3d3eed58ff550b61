Imports ToolsFun

Namespace BL.ActFun.Biz
    ''' <summary>Checks of a user's rights on cases.</summary>
    Public Class DataChecker

        ''' <summary>
        ''' How many budget units of the case with the 動支編號 (its budget-visa and payment lines)
        ''' the user (sysUser.usrSysNo) has no power over in the power set intUsePowerNo
        ''' (sysUserDepPower); 0 when the user may change the case.
        ''' </summary>
        Public Shared Function CheckActNotPowerCnt(ByVal intYear As Integer, ByVal strAcmWordNum As String, ByVal intP3 As Integer, ByVal intUsrSysNo As Integer, _
                                                   ByVal intUsePowerNo As Integer, Optional ByVal strP6 As String = Nothing) As Integer
            Return CInt(MsDbFun.Scalar(Nothing, "SELECT COUNT(DISTINCT V.acvBgtDepCode) FROM (SELECT acmYear, acmNo, acvBgtDepCode FROM actVisa" & _
                " UNION ALL SELECT acmYear, acmNo, acvBgtDepCode FROM actPayVisa) V JOIN actMain M ON M.acmYear=V.acmYear AND M.acmNo=V.acmNo" & _
                " WHERE M.acmYear=@p0 AND M.acmWordNum=@p1 AND NOT EXISTS (SELECT * FROM sysUserDepPower P WHERE P.usrSysNo=@p2 AND P.usePowerNo=@p3" & _
                " AND P.dptCode=V.acvBgtDepCode)", intYear, strAcmWordNum & "", intUsrSysNo, intUsePowerNo))
        End Function
    End Class
End Namespace
