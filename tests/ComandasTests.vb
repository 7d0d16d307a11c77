''' <summary>Each test works on a table of its own: 3, 6, 7 and 8.</summary>
Public Class ComandasTests
    ''' <summary>
    ''' Returns the matching lines ordered by IdComanda, so the tests can index them in insertion
    ''' order; column 0 is IdComanda, which the tests drop with Skip(1) because its value depends on
    ''' earlier runs.
    ''' </summary>
    Private Shared Function Lineas(condicion As String) As List(Of Object())
        Return Navegador.Filas("SELECT IdComanda, NumComanda, IdProducto, Cantidad, Modificadores, CodigosModificadores, Cantidades, Tiempo, Persona, IdEmpleado, QueHizo " _
            & "FROM Comandas WHERE " & condicion & " ORDER BY IdComanda")
    End Function

    <Fact>
    Sub EditaProductoMuestraElProductoSuPrecioYSusModificadores()
        Dim n As New Navegador
        n.Ingresa("1234")
        Dim html As String = n.Abre("EditaProducto.aspx?IdMesa=3&IdProducto=1").Html
        Assert.Contains("<li>Hamburguesa</li><li>Precio: $85.00</li>", html)
        ' The plus and dollar signs are escaped because they are regex operators, and [^>]* skips
        ' whatever attributes lie between maxmod and the id.
        Assert.Matches("value=""3"" minmod=""0"" maxmod=""2"" [^>]*id=""M3"" /><label for=""M3"">Extra queso \+ \$10.00", html)
        Assert.Matches("value=""1"" minmod=""1"" maxmod=""1"" [^>]*id=""M1"" /><label for=""M1"">Término medio", html)
    End Sub

    <Fact>
    Sub MeteDosProductosConLaSiguienteComandaDeLaMesa()
        ' The assertion below expects the post to redirect back to this Referer page.
        Dim n As New Navegador With {.Referer = "AgregaProductos.aspx?IdMesa=3"}
        n.Ingresa("1234")
        ' COALESCE yields 0 when table 3 has no lines yet, so the first new line is expected to
        ' take number 1.
        Dim ultima As Long = Navegador.Filas("SELECT COALESCE(MAX(NumComanda), 0) FROM Comandas WHERE IdMesa = 3")(0)(0)
        Dim r As Navegador.Respuesta = n.Envia("EditaProducto.aspx?IdMesa=3&IdProducto=1", "cantidad", "2", "Modificadores", "3", "Modificadores", "1",
                                               "Especial", "sin pan", "tiempo", "2", "persona", "3")
        Assert.EndsWith("/AgregaProductos.aspx?IdMesa=3", r.Destino)
        n.Envia("EditaProducto.aspx?IdMesa=3&IdProducto=2", "cantidad", "1")
        ' Only lines numbered above ultima are read, so lines left at table 3 by earlier runs are
        ' ignored.
        Dim l As List(Of Object()) = Lineas("IdMesa = 3 AND NumComanda > " & ultima)
        ' Each product gets its own comanda number, ultima+1 then ultima+2; the modifier names and
        ' the special note are joined with no separator, the codes with commas. The second
        ' product, posted without tiempo or persona, gets 1 for both.
        Assert.Equal(New Object() {ultima + 1, 1L, 2L, "Extra quesoTérmino mediosin pan", "[XQ],[TM]", "", 2L, 3L, 1L, 0L}, l(0).Skip(1))
        Assert.Equal(New Object() {ultima + 2, 2L, 1L, "", "", "", 1L, 1L, 1L, 0L}, l(1).Skip(1))
    End Sub

    <Fact>
    Sub CorrigeUnaLineaYSinCantidadConservaLaQueTenia()
        Dim n As New Navegador
        n.Ingresa("1234")
        n.Envia("EditaProducto.aspx?IdMesa=6&IdProducto=1", "cantidad", "2", "Modificadores", "1", "Especial", "bien dorado")
        Dim id As Long = Lineas("IdMesa = 6")(0)(0)
        ' Adding IdComanda makes the page edit the existing line instead of adding one.
        Dim linea As String = "EditaProducto.aspx?IdMesa=6&IdProducto=1&Mesa=6&IdComanda=" & id
        Dim html As String = n.Abre(linea).Html
        Assert.Matches("id=""M1"" checked  losquetraia = ""1""", html)
        Assert.Contains("name=""Especial"" value=""bien dorado""", html)
        ' Logging in again on the same cookie replaces the session's employee; the saved line then
        ' records IdEmployee 2.
        n.Ingresa("5678") ' without permission 1003 the page shows the quantity without its field
        Assert.Contains("<li><label>Cantidad: 2</label></li>", n.Abre(linea).Html)
        ' No cantidad field is sent, so the stored quantity 2 must survive; the empty Especial
        ' clears the note, and Single proves no second line was created.
        n.Envia(linea, "Modificadores", "2", "Modificadores", "4", "Especial", "", "tiempo", "3", "persona", "2")
        Assert.Equal(New Object() {id, 1L, 1L, 2L, "Bien cocidoSin cebolla", "[BC],[SC]", "", 3L, 2L, 2L, 0L}, Lineas("IdMesa = 6").Single())
    End Sub

    <Fact>
    Sub PaqueteSeMeteYSeReabreConSusCantidades()
        Dim n As New Navegador
        n.Ingresa("1234")
        Dim paquete As String = "EditaPaquete.aspx?IdMesa=7&IdProducto=6&NomProducto=Combo 1 $120"
        Dim html As String = n.Abre(paquete).Html
        Assert.Contains("<label for=""P3"">Refresco</label> <input class=""texto cantidadPaquete"" type=""text"" size=""3"" id=""P3"" producto=""3"" value=""2"" />", html)
        Assert.Contains("id=""PrecioPaquete"" type=""hidden"" value=""120""", html)
        ' What the page's script sends: the form to EditaProducto, without its view state.
        Dim r As Navegador.Respuesta = n.EnviaCampos("EditaProducto.aspx?IdMesa=7&IdProducto=6",
            Navegador.Formulario(Regex.Replace(html, "<input [^>]*name=""__VIEWSTATE""[^>]*>", ""), {"__EVENTTARGET", "", "Cantidades", "1:1,3:3"}))
        ' With no Referer set, the package post redirects to Default.aspx.
        Assert.Equal("/Default.aspx", r.Destino)
        Dim linea As Object() = Lineas("IdMesa = 7").Single()
        ' Skip(2).Take(5) selects IdProducto through Cantidades; the package quantities are stored
        ' exactly as sent.
        Assert.Equal(New Object() {6L, 1L, "", "", "1:1,3:3"}, linea.Skip(2).Take(5))
        Assert.Contains("id=""Cantidades"" type=""hidden"" value=""1:1,3:3""", n.Abre(paquete & "&IdComanda=" & linea(0)).Html)
    End Sub

    <Fact>
    Sub UnaOrdenQueFallaMuestraElErrorEnLaPagina()
        Dim n As New Navegador
        n.Ingresa("1234")
        ' Product 999 breaks a foreign key; Destino is Nothing because the page answers with the
        ' error instead of redirecting.
        Dim r As Navegador.Respuesta = n.Envia("EditaProducto.aspx?IdMesa=8&IdProducto=999", "cantidad", "1")
        Assert.Null(r.Destino)
        Assert.Contains("<span>Error al editar producto !!!</span>", r.Html)
        Assert.Contains("FOREIGN KEY constraint failed", r.Html)
        r = n.Envia("EditaProducto.aspx?IdMesa=8&IdProducto=1&IdComanda=99999", "cantidad", "1")
        Assert.Contains("No se encontró la comanda 99999 de esta mesa", r.Html)
        ' Neither failed post may leave a line at table 8.
        Assert.Empty(Lineas("IdMesa = 8"))
    End Sub
End Class
