Imports System.Web

Namespace ToolsFun
    ''' <summary>Messages to the user.</summary>
    Public Class WebMsgFun

        ''' <summary>
        ''' Writes an alert with the message straight into the response, so it reaches the browser
        ''' even when the caller ends the response right after.
        ''' </summary>
        Public Shared Sub Show(ByVal strMsg As String)
            HttpContext.Current.Response.Write("<script type=""text/javascript"">alert('" & HttpUtility.JavaScriptStringEncode(strMsg & "") & "');</script>")
        End Sub
    End Class
End Namespace
