Imports System.Web

Namespace DB.sysMenu.DAT
    ''' <summary>Settings a menu link carries in its request.</summary>
    Public Class sysMenuBZ

        ''' <summary>The request's value of the key as the request's indexer finds it (query string, form, ...), "" when it has none.</summary>
        Public Shared Function Request(ByVal strKey As String, Optional ByVal bolP2 As Boolean = False) As String
            Return HttpContext.Current.Request(strKey) & ""
        End Function
    End Class
End Namespace
