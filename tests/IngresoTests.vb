''' <summary>
''' Tests the login page and its effects against the running program, each through a fresh
''' Navegador. A fresh Navegador starts with an empty cookie jar, so it starts with no session. The
''' tests cover the version and new-version notice shown, the rejection of empty, wrong or inactive
''' keys, and the session a correct key fills. They check the row written to Errores on login and
''' the permissions the pages then show. They also check that pages opened without a login redirect
''' to Ingreso.aspx.
''' </summary>
Public Class IngresoTests
    <Fact>
    Sub IngresoMuestraLaVersionYElAviso()
        Dim html As String = New Navegador().Abre("Ingreso.aspx").Html
        Assert.Contains("<span id=""Version"">1.0</span>", html)
        ' The notice compares the page's version 1.0 with a newer mobile version, 2.0.
        Assert.Contains("Hay una nueva versión de Movil: 2.0", html)
    End Sub

    <Fact>
    Sub ClaveVaciaIncorrectaOInactivaNoEntran()
        Dim n As New Navegador
        ' An empty key shows its own message without the ErrorPanel; wrong or inactive keys show
        ' both.
        Dim r As Navegador.Respuesta = n.Ingresa("")
        Assert.Null(r.Destino)
        Assert.Contains("<span id=""MensajesLabel"">Clave vacía !!!</span>", r.Html)
        Assert.DoesNotContain("id=""ErrorPanel""", r.Html)
        For Each clave As String In {"0000", "9999"} ' wrong, and the inactive employee's
            r = n.Ingresa(clave)
            Assert.Null(r.Destino)
            Assert.Contains("<span id=""MensajesLabel"">Clave incorrecta !!!</span>", r.Html)
            Assert.Contains("id=""ErrorPanel""", r.Html)
        Next
        ' After the failed logins the session still has no employee, so Default redirects to
        ' Ingreso.
        Assert.Equal("/Ingreso.aspx", n.Abre("Default.aspx").Destino)
    End Sub

    <Fact>
    Sub ClaveCorrectaLlenaLaSesionYAnotaElIngreso()
        ' Counting before and after, instead of expecting one row, keeps the test valid when
        ' earlier runs left the same login row.
        Dim anotado As String = "SELECT COUNT(*) FROM Errores WHERE Tipo = 'O' AND Texto = 'El usuario Beto Ruiz se logeo en Movil versión 1.0'"
        Dim antes As Long = Navegador.Filas(anotado)(0)(0)
        Dim n As New Navegador
        Assert.Equal("/Default.aspx", n.Ingresa("5678").Destino)
        Assert.Contains("<a href=""AuditoriaImpresion.aspx"">", n.Abre("Default.aspx").Html)
        Assert.True(Navegador.Filas(anotado)(0)(0) > antes)
        ' The pages get the employee's permissions: Beto's 1002 and 1004 are not allowed, Ana's are.
        Assert.Matches("id=""PuedeBorrar""[^>]*>0<", n.Abre("EditaProducto.aspx?IdMesa=3&IdProducto=2").Html)
        n.Ingresa("1234")
        Assert.Matches("id=""PuedeNegativo""[^>]*>-1<", n.Abre("EditaProducto.aspx?IdMesa=3&IdProducto=2").Html)
    End Sub

    <Fact>
    Sub EntradaConBaseDeDatosPideLaClaveYNoCambiaLaBaseDeLosDemas()
        Dim n As New Navegador
        ' Opening Ingreso with BD and U neither redirects nor grants a session.
        Assert.Null(n.Abre("Ingreso.aspx?BD=Otra&U=1").Destino)
        Assert.Equal("/Ingreso.aspx", n.Abre("Default.aspx").Destino)
        Assert.Contains("Clave incorrecta !!!", n.Envia("Ingreso.aspx?BD=Otra&U=1", "ClaveTextBox", "0000", "Adelante", "Adelante").Html)
        ' A separate browser with no BD parameter still logs into the usual database.
        Assert.Equal("/Default.aspx", New Navegador().Ingresa("5678").Destino)
    End Sub

    <Fact>
    Sub SinIngresoLasPaginasVanAIngreso()
        Dim n As New Navegador
        For Each pagina As String In {"Default.aspx", "EditaProducto.aspx?IdMesa=1&IdProducto=1", "EditaPaquete.aspx?IdMesa=1&IdProducto=6", "AuditoriaImpresion.aspx"}
            Assert.Equal("/Ingreso.aspx", n.Abre(pagina).Destino)
        Next
    End Sub
End Class
