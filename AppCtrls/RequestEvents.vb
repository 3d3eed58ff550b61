Imports System.Web

Namespace AppCtrls
    ''' <summary>
    ''' The handlers of a sub-form's Shared events, kept for the request (HttpContext.Items): a page
    ''' attaches them through the control's class name, and only that request's handlers hear its control.
    ''' </summary>
    Friend Module RequestEvents
        Friend Function Handlers(ByVal strKey As String) As [Delegate]
            Return TryCast(HttpContext.Current.Items(strKey), [Delegate])
        End Function

        Friend Sub Attach(ByVal strKey As String, ByVal objHandler As [Delegate])
            HttpContext.Current.Items(strKey) = [Delegate].Combine(Handlers(strKey), objHandler)
        End Sub

        Friend Sub Detach(ByVal strKey As String, ByVal objHandler As [Delegate])
            HttpContext.Current.Items(strKey) = [Delegate].Remove(Handlers(strKey), objHandler)
        End Sub
    End Module
End Namespace
