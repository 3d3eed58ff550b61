Imports System.Web

Namespace Sys.BusinessLayer.Info
    ''' <summary>The signed-in user's session values.</summary>
    Public Class SysSessions
        ''' <summary>The working year (ROC) the user signed in with.</summary>
        Public Shared ReadOnly Property default_Year As Integer
            Get
                Return CInt(Val(HttpContext.Current.Session("Default_Year") & ""))
            End Get
        End Property
    End Class
End Namespace
