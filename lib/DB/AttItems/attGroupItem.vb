Imports ToolsFun

Namespace DB.AttItems.DAT
    ''' <summary>Attachment kinds of the menu entries.</summary>
    Public Class attGroupItem

        ''' <summary>The attachment kind (atkCode) of a menu by its alias or name; "" when it has none.</summary>
        Public Shared Function GetAttItemForMenuVal(ByVal strMenuName As String) As String
            Return MsDbFun.Scalar(Nothing, "SELECT MIN(atkCode) FROM attKind WHERE atkMenuName=@p0", strMenuName & "") & ""
        End Function
    End Class
End Namespace
