' Prepares a page for editing a package on an order. It checks employee security, stores a
' same-host return address on first load, and copies the table, product and order identifiers from
' the request into hidden fields. It takes the package price from the product name, then fills the
' menu, the package's products and, for an existing order, its quantities.
Partial Public Class EditaPaquete
    Inherits System.Web.UI.Page
    Public laVersion As String = My.Settings.Version

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim iP As New iPadClass
        ' Redirects to the login page when the security array's upper bound is 100 or less.
        If iP.ChecaSeguridadEmpleado.GetUpperBound(0) <= 100 Then
            Response.Redirect("Ingreso.aspx")
        End If

        If Not IsPostBack Then
            ' Only a referrer on this same host is kept as the return target, so a foreign or
            ' missing referrer falls back to Default.aspx.
            If Request.UrlReferrer Is Nothing OrElse Not String.Equals(Request.UrlReferrer.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase) Then
                OndeVoy.Value = "Default.aspx"
            Else
                OndeVoy.Value = Request.UrlReferrer.OriginalString
            End If
        End If

        Dim IdComanda As String = "0"
        Dim IdMesa As String = ""
        Dim EstaMesa As String = ""
        Dim IdProducto As String = ""
        Dim NumComanda As String = ""

        ' Missing either identifier sends the user to Default.aspx.
        If Request("IdMesa") Is Nothing Or Request("IdProducto") Is Nothing Then
            Response.Redirect("Default.aspx")
        End If

        IdMesa = Request("IdMesa")
        IdProducto = Request("IdProducto")
        NumComanda = Request("NumComanda")
        If Not Request("IdComanda") Is Nothing Then IdComanda = Request("IdComanda")
        If Not Request("Mesa") Is Nothing Then EstaMesa = Request("Mesa")

        Me.IdComanda.Value = IdComanda
        Me.IdMesa.Value = IdMesa
        Me.IdProductoDelPaquete.Value = IdProducto
        Me.NumComanda.Value = NumComanda

        Me.EstaMesa.InnerText = EstaMesa

        Me.cualPaquete.InnerText = Request("NomProducto")
        ' The price is the text after the first "$"; "Combo $120" gives "120", and a name without
        ' "$" is kept whole because IndexOf returns -1.
        Me.PrecioPaquete.Value = Me.cualPaquete.InnerText.Substring(Me.cualPaquete.InnerText.IndexOf("$") + 1)

        Me.mainsubmenu.InnerHtml = iP.Menu
        Me.olEdita.InnerHtml = iP.LeeProductosDeUnPaquete(CInt(Request.QueryString("IdProducto")))
        ' IdComanda stays "0" when not supplied, so quantities are loaded only for an existing
        ' order.
        If IdComanda <> 0 Then
            Me.Cantidades.Value = iP.LeeComandaPaquete(CInt(IdComanda))
        End If
    End Sub
End Class
