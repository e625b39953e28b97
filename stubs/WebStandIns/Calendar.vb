' Stand-in for the vendor's date-picker control (ComponentArt Calendar) that the designer files declare.
' No code calls it; it renders nothing.
Namespace ComponentArt.Web.UI
    Public Class Calendar
        Inherits System.Web.UI.WebControls.WebControl
    End Class
End Namespace
