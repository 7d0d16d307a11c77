''' <summary>
''' Calls the Servicios.asmx methods directly with JSON bodies and checks both the returned fields
''' and the database. The station test runs a full cycle on station 70: create it, reject the same
''' number, modify it, attach a table, then delete it with its tables. The table test adds, rejects
''' and removes a table of station 80. Messages come back in the huboError, mensaje, agrega, quita
''' and regresa properties.
''' </summary>
Public Class ServiciosTests
    Private Shared Function Json(ParamArray campos() As Object) As String
        ' Pairs the arguments as name and value, for example Json("Mensaje", "hola") gives
        ' {"Mensaje":"hola"}; integer division drops an odd last argument, and a repeated name
        ' makes ToDictionary throw.
        Return Text.Json.JsonSerializer.Serialize(Enumerable.Range(0, campos.Length \ 2).ToDictionary(Function(i) CStr(campos(2 * i)), Function(i) campos(2 * i + 1)))
    End Function

    <Fact>
    Sub HelloWorldDevuelveSuMensaje()
        Assert.Equal("hola", New Navegador().Servicio("HelloWorld", Json("Mensaje", "hola")).GetString())
    End Sub

    <Fact>
    Sub ActualizaEstacionDaDeAltaRechazaElMismoNumeroModificaYBorraConSusMesas()
        Dim n As New Navegador
        Dim alta As String = Json("esAlta", 1, "esBaja", 0, "idEstacion", 70, "descripcion", "Patio", "idCaja", 1)
        ' An empty huboError means success; the same alta sent again must be refused.
        Assert.Equal("", n.Servicio("ActualizaEstacion", alta).GetProperty("huboError").GetString())
        Assert.Equal("Este número de estación ya existe !!!", n.Servicio("ActualizaEstacion", alta).GetProperty("huboError").GetString())
        Dim r = n.Servicio("ActualizaEstacion", Json("esAlta", 0, "esBaja", 0, "idEstacion", 70, "descripcion", "Patio techado", "idCaja", 2))
        Assert.Equal("Estación modificada !!!", r.GetProperty("mensaje").GetString())
        Assert.Equal(New Object() {70L, "Patio techado", 2L}, Navegador.Filas("SELECT * FROM Estaciones WHERE IdEstacion = 70").Single())
        ' The attached table lets the later delete check that the station's tables go with it.
        n.Servicio("ActualizaEstacionMesa", Json("esBaja", 0, "idEstacion", 70, "mesa", "P1", "idEstacionMesa", 0))
        r = n.Servicio("ActualizaEstacion", Json("esAlta", 0, "esBaja", 1, "idEstacion", 70, "descripcion", "", "idCaja", 0))
        Assert.Equal("", r.GetProperty("huboError").GetString())
        Assert.Equal("Estaciones.aspx", r.GetProperty("regresa").GetString())
        ' The UNION ALL checks both tables at once, so any leftover station or table row fails the
        ' test.
        Assert.Empty(Navegador.Filas("SELECT 1 FROM Estaciones WHERE IdEstacion = 70 UNION ALL SELECT 1 FROM EstacionesMesas WHERE IdEstacion = 70"))
    End Sub

    <Fact>
    Sub ActualizaEstacionMesaAgregaRechazaLaQueYaEstaYQuita()
        Dim n As New Navegador
        n.Servicio("ActualizaEstacion", Json("esAlta", 1, "esBaja", 0, "idEstacion", 80, "descripcion", "Jardín", "idCaja", 1))
        ' The angle brackets check that the table name is HTML-escaped in replies but stored raw.
        Dim agrega As String = Json("esBaja", 0, "idEstacion", 80, "mesa", "J<1>", "idEstacionMesa", 0)
        Dim r = n.Servicio("ActualizaEstacionMesa", agrega)
        Assert.Equal("", r.GetProperty("huboError").GetString())
        Assert.Equal("<li>J&lt;1&gt;</li>", r.GetProperty("agrega").GetString())
        Assert.Equal("La mesa J&lt;1&gt; ya está en la Estación 80", n.Servicio("ActualizaEstacionMesa", agrega).GetProperty("huboError").GetString())
        Dim id As Long = Navegador.Filas("SELECT IdEstacionMesa FROM EstacionesMesas WHERE IdEstacion = 80 AND Mesa = 'J<1>'").Single()(0)
        ' Removal is by idEstacionMesa, read from the database, so the mesa name can be empty.
        r = n.Servicio("ActualizaEstacionMesa", Json("esBaja", 1, "idEstacion", 80, "mesa", "", "idEstacionMesa", id))
        Assert.Equal("SI", r.GetProperty("quita").GetString())
        Assert.Empty(Navegador.Filas("SELECT 1 FROM EstacionesMesas WHERE IdEstacion = 80"))
    End Sub
End Class
