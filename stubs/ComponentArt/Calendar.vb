' Stand-in for the third-party ComponentArt calendar control: FrmBudget declares UCDate with this
' type and uses none of its members, so it renders nothing of its own.
Namespace ComponentArt.Web.UI
    Public Class Calendar
        Inherits System.Web.UI.WebControls.WebControl
    End Class
End Namespace
