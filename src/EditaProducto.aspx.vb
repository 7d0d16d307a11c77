Imports System.Data.SqlClient
Public Class EditaProducto
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Read once when the page object is built, from the same setting that `Page_Load` later copies
    ''' into the `Version` label.
    ''' </summary>
    Public laVersion As String = My.Settings.Version
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Version.Text = My.Settings.Version
        Dim iP As New iPadClass
        ' The employee's access array must have an upper bound above 100, otherwise the user is
        ' sent to `Ingreso.aspx`. The one-argument `Response.Redirect` ends the request, so
        ' nothing below runs in that case.
        If iP.ChecaSeguridadEmpleado.GetUpperBound(0) <= 100 Then Response.Redirect("Ingreso.aspx")
        Dim Acceso() As Integer
        Dim IdEmpleado As Integer = 0

        ' The array is fetched again for use below; entries 1002, 1003 and 1004 are read later to
        ' decide what the page shows and allows.
        Acceso = iP.ChecaSeguridadEmpleado
        ' These defaults apply when neither the posted form nor the stored order line supplies a
        ' value. `Tiempo` and `Persona` start at 1.
        Dim Cantidad As Double = 0
        Dim Tiempo As Integer = 1
        Dim Especial As String = ""
        Dim Persona As Integer = 1

        ' Stays 0 when the session has no employee; the value is passed to `CorrigeProducto` when
        ' an existing line is corrected.
        If Session("s_IdEmpleado") IsNot Nothing Then
            IdEmpleado = CInt(Session("s_IdEmpleado"))
        End If
        ' A postback saves the edit. The first request only records where to return after saving.
        If Me.IsPostBack Then
            Cantidad = 0
            Especial = ""
            Dim IdComanda As Integer = 0
            Dim IdMesa As Integer = 0
            Dim IdProducto As Integer = 0
            Dim Mensaje As String = "0"
            Dim NumComanda As String = ""
            Dim Cantidades As String = ""
            Dim Modificacion As String = ""
            ' `Request(...)` looks in the query string, form, cookies and server variables. The
            ' assignments convert strings to numbers, so a non-numeric value raises an exception
            ' here.
            If Not Request("IdComanda") Is Nothing Then
                IdComanda = Request("IdComanda")
            End If
            If Not Request("NumComanda") Is Nothing Then
                NumComanda = Request("NumComanda")
            End If
            If Not Request("IdProducto") Is Nothing Then
                IdProducto = Request("IdProducto")
            End If
            If Not Request("IdMesa") Is Nothing Then
                IdMesa = Request("IdMesa")
            End If
            If Not Request("cantidad") Is Nothing Then
                Cantidad = CDbl(Request("cantidad"))
            End If
            If Not Request("Modificadores") Is Nothing Then
                Modificacion = Request("Modificadores")
            End If
            If Not Request("Especial") Is Nothing Then
                Especial = Request("Especial")
            End If
            If Not Request("tiempo") Is Nothing Then
                Tiempo = CInt(Request("tiempo"))
            End If
            If Not Request("persona") Is Nothing Then
                Persona = CInt(Request("persona"))
            End If
            If Not Request("Cantidades") Is Nothing Then
                Cantidades = Request("Cantidades")
            End If
            ' A nonzero `IdComanda` means an existing order line is corrected. Zero means a new
            ' line, which first gets the table's next order number and is then inserted with
            ' `MeteOrden`.
            If IdComanda <> 0 Then
                Mensaje = iP.CorrigeProducto(IdMesa, Cantidad, IdProducto, Cantidades, Especial, Tiempo, Persona, IdComanda, IdEmpleado, Modificacion)
            Else
                NumComanda = iP.SiguienteComandaDeEstaMesa(IdMesa)
                Mensaje = iP.MeteOrden(IdMesa, Cantidad, IdProducto, Cantidades, Especial, Tiempo, Persona, Modificacion, NumComanda)

            End If

            ' An empty message means success, and the browser goes back to the page stored in
            ' `OndeVoy`, filtered by `DestinoLocal`. Any other text is shown inside an error panel
            ' as HTML.
            If Mensaje = "" Then
                Response.Redirect(DestinoLocal(OndeVoy.Value))
            Else
                Me.Mensaje.InnerHtml = "<div class=""h-separator margin-lr-7""></div>" _
                & "<div class=""notification error panel margin-lr-7""><div class=""border-top""></div> " _
                & "<div class=""border-middle""><span>Error al editar producto !!!</span></div>" _
                & "<div class=""border-bottom""></div></div>" _
                & "<div>" _
                & Mensaje _
                & "</div>"
                Me.SetFocus(Me.Mensaje)
            End If

        Else
            ' On the first request the referring page is kept in the hidden `OndeVoy` field, so
            ' the later postback knows where to return. Without a referrer it falls back to
            ' `Default.aspx`.
            If Request.UrlReferrer Is Nothing Then
                OndeVoy.Value = "Default.aspx"
            Else
                OndeVoy.Value = Request.UrlReferrer.OriginalString
            End If
        End If
        ' Setting 13 equal to "1" makes the page load the list of reasons. The permission values
        ' 1002 and 1004 are written into the page as text.
        Dim PideMotivo As String = iP.LeeEstado(13)
        PuedeBorrar.InnerText = Acceso(1002)
        PuedeNegativo.InnerText = Acceso(1004)
        Me.PideMotivo.InnerText = PideMotivo
        If PideMotivo = "1" Then Motivos.InnerHtml = iP.LeeMotivos
        Dim cComanda As String = "0"
        Dim cMesa As String = ""
        Dim Mesa As String = ""
        Dim Producto As String = ""
        Dim Comanda As String = ""
        ' Both `IdMesa` and `IdProducto` are required on every request, postbacks included;
        ' without them the user goes to `Default.aspx`. `NumComanda` may still be `Nothing` here.
        If Request("IdMesa") Is Nothing Or Request("IdProducto") Is Nothing Then
            Response.Redirect("Default.aspx")
        Else
            cMesa = Request("IdMesa")
            Producto = Request("IdProducto")
            Comanda = Request("NumComanda")
        End If

        If Not Request("IdComanda") Is Nothing Then
            cComanda = Request("IdComanda")
        End If

        If Not Request("Mesa") Is Nothing Then
            Mesa = Request("Mesa")
        End If
        ' Copying the request values into hidden fields lets the next postback send them back
        ' unchanged. `cComanda` stays "0" for a new line.
        IdComanda.Value = cComanda
        IdMesa.Value = cMesa
        IdProducto.Value = Producto
        NumComanda.Value = Comanda
        mainsubmenu.InnerHtml = iP.Menu()

        ' Traerse los grupos modificadores a los que pertenece el modificador
        Dim conn As New SqlConnection(My.Settings.InfocajaConnectionString)
        Dim lee As SqlDataReader
        Dim mComanda As New SqlCommand
        Try
            conn.Open()
        Catch eMensaje As Exception

        End Try
        mComanda.Connection = conn
        ' The LEFT JOINs give one row per modifier linked to the product, or a single row with
        ' null modifier columns when it has none. Order columns are non-null only when
        ' `@IdComanda` matches an order row. A maximum of 0 becomes 1000, and product-specific
        ' group limits override the group's own.
        mComanda.CommandText = "SELECT" _
        & " P.IdProducto" _
        & ", P.NomProducto" _
        & ", MP.IdModificador" _
        & ", M.Descripcion" _
        & ", M.Precio" _
        & ", MM.NombreGrupo as Grupo" _
        & ", CodigoModificador" _
        & ", C.Cantidad" _
        & ", C.Tiempo" _
        & ", C.Persona" _
        & ", C.Modificadores" _
        & ", C.CodigosModificadores" _
        & ", P.Precio as PrecioProducto" _
        & ", P.MinMod as MinModProd" _
        & ", CASE WHEN P.MaxMod = 0 THEN 1000 ELSE P.MaxMod END as MaxModProd" _
        & ", CASE WHEN GMP.Minimo IS NOT NULL THEN GMP.Minimo ELSE MM.Minimo END as MinModGM" _
        & ", CASE WHEN GMP.Maximo IS NOT NULL THEN GMP.Maximo ELSE CASE WHEN MM.Maximo = 0 THEN 1000 ELSE MM.Maximo END END as MaxModGM" _
        & " FROM Productos P LEFT JOIN ModificadoresProductos MP ON P.IdProducto = MP.IdProducto " _
        & " LEFT JOIN Modificadores M ON MP.IdModificador = M.IdModificador " _
        & " LEFT JOIN GruposModificadores MM ON M.IdGrupoModificador = MM.IdGrupoModificador " _
        & " LEFT JOIN GrupoModificadoresProductos GMP ON M.IdGrupoModificador = GMP.IdGrupoModificador AND P.IdProducto = GMP.IdProducto" _
        & " LEFT JOIN Comandas C ON C.IdProducto = P.IdProducto AND C.IdComanda = @IdComanda" _
        & " WHERE P.IdProducto = @IdProducto" _
        & " ORDER BY Grupo, Descripcion "
        ' Both parameters take the strings just stored in the hidden fields.
        mComanda.Parameters.AddWithValue("@IdComanda", IdComanda.Value)
        mComanda.Parameters.AddWithValue("@IdProducto", IdProducto.Value)
        ' If the query fails, the error is logged and `lee` stays `Nothing`. The `IsNot Nothing`
        ' checks below then skip the form body.
        Try
            lee = mComanda.ExecuteReader
        Catch ebd As Exception
            iP.EscribeError("iPad error al leer producto: " & ebd.Message, "O")
        End Try
        ' Product and order columns repeat on every row, so `Inicio` makes the header, quantity
        ' and stored modifier text come only from the first row.
        Dim Inicio As Boolean = False
        Especial = ""
        olEdita.InnerHtml = ""
        If lee IsNot Nothing AndAlso lee.HasRows Then
            While lee.Read()
                If Inicio = False Then
                    ' Para agregar el input hidden que genera los mínimos o máximos del producto
                    olEdita.InnerHtml &= "<input type=""hidden"" id=""minmaxmod"" minmod=""" & lee("MinModProd") & """ maxmod=""" & lee("MaxModProd") & """> "
                    olEdita.InnerHtml &= "<li><hr><input type=""submit"" class=""botonBlanco"" value=""Adelante""></li>" & _
                    "<li>" & Server.HtmlEncode(lee("NomProducto").ToString()) & "</li>" & _
                    "<li>Precio: "
                    If Not IsDBNull(lee("PrecioProducto")) Then
                        olEdita.InnerHtml &= FormatCurrency(lee("PrecioProducto"), 2)
                    Else
                        olEdita.InnerHtml &= FormatCurrency(0, 2)
                    End If
                    olEdita.InnerHtml &= "</li><hr />"
                    ' Aquí hay que poner la cantidad

                    If (Acceso(1003) = -1) Or IdComanda.Value = 0 Then
                        olEdita.InnerHtml &= "<li><label>Cantidad: </label></li><li><ul class=""masmenos"">" _
                        & "<li><a id=""baja"" class=""botonRedondo"" href=""#"">-</a></li>" _
                        & "<li><input name=""cantidad"" id=""cantidad"" size=""3"" class=""texto"" type=""text"" value="""

                        ' A new line has no stored quantity, so the field defaults to 1.
                        If Not IsDBNull(lee("Cantidad")) Then
                            olEdita.InnerHtml &= lee("Cantidad")
                        Else
                            olEdita.InnerHtml &= "1"
                        End If
                        olEdita.InnerHtml &= """></li><li><a id=""sube"" class=""botonRedondo"" href=""#"">+</a></li></ul><div class=""clear""></div><hr /></li>"

                    Else
                        olEdita.InnerHtml &= "<li><label>Cantidad: " & lee("Cantidad") & "</label></li>"
                    End If

                    ' `Especial` starts as the full stored modifier text. The description of each
                    ' ticked modifier is cut out below, so only free text remains; for example,
                    ' "Sin sal Extra queso" with "Extra queso" ticked leaves "Sin sal ".
                    If Not IsDBNull(lee("Modificadores")) Then
                        Especial = lee("Modificadores")
                    End If
                    Inicio = True
                End If
                ' Each modifier becomes a checkbox carrying its group's minimum and maximum and a
                ' counter starting at "0". Its `id` is "M" plus the modifier id, which the label's
                ' `for` refers to.
                If Not IsDBNull(lee("IdModificador")) Then
                    olEdita.InnerHtml &= "<li><input class=""regular-checkbox"" type=""checkbox"" name=""Modificadores"" value=""" & lee("IdModificador") & """ " _
                    & "minmod=""" & lee("MinModGM") & """ maxmod=""" & lee("MaxModGM") & """ " _
                    & "cuantosVan = ""0"" " _
                    & "id=""M" & lee("IdModificador") & """"
                    ' The stored codes are a comma-separated list of bracketed codes. The brackets
                    ' keep code 1 from matching "[12]". `losquetraia` counts exact repeats:
                    ' "[7],[7],[9]" with code 7 gives 2.
                    If Not IsDBNull(lee("CodigosModificadores")) Then
                        Dim x() As String = lee("CodigosModificadores").ToString.Split(",")
                        If lee("CodigosModificadores").ToString.Contains("[" & lee("CodigoModificador") & "]") Then
                            olEdita.InnerHtml &= " checked "
                            Dim losquetraia() As String = Array.FindAll(x, Function(ByVal x1 As String) (x1 = "[" & lee("CodigoModificador") & "]"))
                            olEdita.InnerHtml &= " losquetraia = """ & losquetraia.Length.ToString & """ "
                            If Not IsDBNull(lee("Descripcion")) Then
                                ' `Replace` removes every occurrence of the description, not just
                                ' one.
                                Especial = Especial.Replace(lee("Descripcion"), "")
                            End If
                        End If
                    End If
                    olEdita.InnerHtml &= " /><label for=""M" & lee("IdModificador") & """>" & Server.HtmlEncode(lee("Descripcion").ToString())
                    If Not IsDBNull(lee("Precio")) Then
                        olEdita.InnerHtml &= " + " & FormatCurrency(lee("Precio"), 2)
                    End If
                    olEdita.InnerHtml &= "</label></li>"

                End If
                ' Stored person and course values override both the defaults and any posted
                ' values, so the form redisplays what the order line holds.
                If Not IsDBNull(lee("Persona")) Then
                    Persona = CInt(lee("Persona"))
                End If
                If Not IsDBNull(lee("Tiempo")) Then
                    Tiempo = CInt(lee("Tiempo"))
                End If
            End While
            ' The special-modifier field is emitted only when the query returned rows. Its name
            ' matches the "Especial" key read on postback.
            olEdita.InnerHtml &= "<li><label for=""ModEsp"">Modificador Especial: </label></li>" _
            & "<li><input class=""texto"" id=""ModEsp"" type=""text"" name=""Especial"" value=""" & Server.HtmlEncode(Especial) & """ /></li>"
        End If
        ' The reader is closed before its connection.
        If lee IsNot Nothing Then lee.Close()
        conn.Close()
        ' The input names "tiempo" and "persona" are the keys read back on postback. Each field is
        ' filled with the value settled above.
        olEdita.InnerHtml &= "<hr />" _
        & "<li><label>Tiempo: </label></li><li><ul class=""masmenos"">" _
        & "<li><a id=""ebajaTiempo"" class=""botonRedondo"" href=""#"">-</a></li>" _
        & "<li><input name=""tiempo"" id=""tiempo"" size=""3"" class=""texto"" type=""text"" value=""" & Tiempo & """></li>" _
        & "<li><a id=""esubeTiempo"" class=""botonRedondo"" href=""#"">+</a></li></ul><div class=""clear""></div></li>" _
        & "<li><label>Persona: </label></li><li><ul class=""masmenos"">" _
        & "<li><a id=""ebajaPersona"" class=""botonRedondo"" href=""#"">-</a></li>" _
        & "<li><input name=""persona"" id=""persona"" size=""3"" class=""texto"" type=""text"" value=""" & Persona & """></li>" _
        & "<li><a id=""esubePersona"" class=""botonRedondo"" href=""#"">+</a></li></ul><div class=""clear""></div></li>"
        olEdita.InnerHtml &= "<li><hr><input type=""submit"" class=""botonBlanco"" value=""Adelante""></li>"
        ' A new line gets the "Nuevo Producto" heading. An existing one gets a link back to
        ' `AgregaProductos.aspx` for the table and shows the table's name.
        If cComanda = "0" Then
            Nuevo.InnerHtml = "Nuevo Producto"
        Else
            alaMesa.HRef = "AgregaProductos.aspx?IdMesa=" & cMesa
            EstaMesa.InnerText = Mesa
        End If
    End Sub

    ''' <summary>
    ''' Returns `destino` only when it stays on this site, and `Default.aspx` otherwise. An absolute
    ''' URI must be http or https with the current request's host, compared without case. A relative
    ''' one is refused when it starts with "//", "/\" or "\", or contains ":". For example,
    ''' "Mesas.aspx?IdMesa=4" passes, while "//otro/x" and "javascript:x" do not.
    ''' </summary>
    Private Function DestinoLocal(ByVal destino As String) As String
        ' The hidden field's value can arrive as `Nothing`, which is mapped to the default page.
        If destino Is Nothing Then Return "Default.aspx"
        Dim u As Uri = Nothing
        If Uri.TryCreate(destino, UriKind.Absolute, u) Then
            If (u.Scheme = Uri.UriSchemeHttp OrElse u.Scheme = Uri.UriSchemeHttps) AndAlso String.Equals(u.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase) Then Return destino
            Return "Default.aspx"
        End If
        If destino.StartsWith("//") OrElse destino.StartsWith("/\") OrElse destino.StartsWith("\") OrElse destino.Contains(":") Then Return "Default.aspx"
        Return destino
    End Function

End Class
