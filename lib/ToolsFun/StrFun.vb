Namespace ToolsFun
    ''' <summary>Text helpers.</summary>
    Public Class StrFun

        ''' <summary>The whole number a value reads as (a session value, a request value); 0 when it is empty or no number.</summary>
        Public Shared Function atoi(ByVal objVal As Object) As Integer
            Dim intVal As Integer
            If Integer.TryParse((objVal & "").Trim(), intVal) Then Return intVal
            Return 0
        End Function
    End Class
End Namespace
