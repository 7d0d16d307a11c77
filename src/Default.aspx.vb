''' <summary>The page after the login: the menu, for a logged-in employee only.</summary>
Public Class _Default
    Inherits System.Web.UI.Page

    Protected WithEvents mainsubmenu As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim iP As New iPadClass
        If iP.ChecaSeguridadEmpleado.GetUpperBound(0) <= 100 Then Response.Redirect("Ingreso.aspx")
        mainsubmenu.InnerHtml = iP.Menu()
    End Sub
End Class
