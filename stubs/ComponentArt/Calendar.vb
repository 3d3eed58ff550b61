' Stand-in for ComponentArt.Web.UI.Calendar (a third-party date picker that no registry serves).
' The pages only declare fields of this type; it renders nothing.
Namespace ComponentArt.Web.UI
    Public Class Calendar
        Inherits System.Web.UI.WebControls.WebControl
    End Class
End Namespace
