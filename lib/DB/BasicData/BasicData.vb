Imports System.Data
Imports ToolsFun

' The pages call DB.BasicData.DAT.BasicData.GetStaffDataForDDL, and some import both DB.BasicData.DAT
' and DB.LSBAct.DAT to call DB.LSBAct.DAT.BasicData.CheckSession as BasicData.CheckSession. A class
' named BasicData here would make that name ambiguous; a namespace holding a module does not.
Namespace DB.BasicData.DAT.BasicData
    ''' <summary>Staff of the units.</summary>
    Public Module StaffDT

        ''' <summary>Payees of the kind (1 = staff) in the unit as Code (staff no) / Name.</summary>
        Public Function GetStaffDataForDDL(ByVal intPayKind As Integer, ByVal strDepNo As String) As DataTable
            Return MsDbFun.Query(Nothing, "SELECT payCode AS Code, payName AS Name FROM basPayName WHERE payKind=@p0 AND dptCode=@p1 ORDER BY payCode", CStr(intPayKind), strDepNo & "")
        End Function
    End Module
End Namespace

Namespace DB.BasicData.DAT

    ''' <summary>Base items (基本項目) as Code "kind:code" / Name.</summary>
    Public Class codBaseItems
        Public Shared Function GetBaseItemsDT(ByVal strKindCode As String) As DataTable
            Return MsDbFun.Query(Nothing, "SELECT baiKindCode+':'+baiCode AS Code, baiName AS Name FROM codBaseItems WHERE baiKindCode=@p0 ORDER BY baiCode", strKindCode & "")
        End Function
    End Class

    ''' <summary>Visa kinds (簽證種類) as Code / Name.</summary>
    Public Class codVisaKind
        Public Shared Function GetVisaKindDT() As DataTable
            Return MsDbFun.Query(Nothing, "SELECT vskCode AS Code, vskName AS Name FROM codVisaKind ORDER BY vskCode")
        End Function
    End Class

    ''' <summary>Procurement methods (採購方式) as Code / Name.</summary>
    Public Class codProdMethod
        Public Shared Function GetProdMethodDT() As DataTable
            Return MsDbFun.Query(Nothing, "SELECT pcmCode AS Code, pcmName AS Name FROM codProdMethod ORDER BY pcmCode")
        End Function
    End Class
End Namespace
