Imports System.Text.Json

' One test at a time: the empty list of tables hides every pending line for a moment.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Prints tables 1, 4 and 5; the spool folder and the report files are this class's.</summary>
Public Class ImpresionTests
    Private Shared ReadOnly Spool As String = Path.Combine(Navegador.Raiz, "run", "spool")

    ''' <summary>Reprints the table's tickets; gives the page's report and each print as "printer|Text3|products".</summary>
    Private Shared Function Reimprime(n As Navegador, mesa As String, ByRef impresiones As List(Of String)) As String
        For Each f As String In Directory.GetFiles(Spool)
            File.Delete(f)
        Next
        Dim html As String = n.Envia("AuditoriaImpresion.aspx", "lasMesas", mesa, "Adelante", "Adelante").Html
        impresiones = Directory.GetFiles(Spool).Select(Function(f) JsonDocument.Parse(File.ReadAllText(f)).RootElement).Select(Function(j) _
            j.GetProperty("Impresora").GetString() & "|" & j.GetProperty("Textos").GetProperty("Text3").GetString() & "|" &
            String.Join(",", j.GetProperty("Filas").EnumerateArray().Select(Function(f) f.GetProperty("Mesa").GetString() & ":" & f.GetProperty("NomProducto").GetString()))).OrderBy(Function(s) s).ToList()
        Return html
    End Function

    <Fact>
    Sub ReimprimeLasComandasDeLaMesaEnCadaImpresoraYLasMaestras()
        Dim n As New Navegador
        n.Ingresa("1234")
        Dim lista As String = n.Abre("AuditoriaImpresion.aspx").Html
        Assert.Contains("<option value=""1"">1</option>", lista)
        Assert.DoesNotContain("<option value=""2"">", lista) ' its only line was printed
        Dim reportes As String = Path.Combine(Navegador.Raiz, "src", "Reportes")
        If Directory.Exists(reportes) Then Directory.Delete(reportes, True)
        Dim impresiones As List(Of String) = Nothing
        Dim html As String = Reimprime(n, "1", impresiones)
        Assert.Contains("<tr><td>Carga formato de Comanda</td><td class=""exito"">OK cargado del Sistema</td></tr>", html)
        Assert.Contains("OK Caja no. 1", html)
        Assert.DoesNotContain("fracaso", html)
        Dim maestra As String = "* COMANDA MAESTRA *" & vbCrLf
        Assert.Equal({"BARRA||1:Refresco", "CAJA|" & maestra & "ALIMENTOS|1:Hamburguesa", "CAJA|" & maestra & "BEBIDAS|1:Refresco",
                      "CAJA|" & maestra & "BEBIDAS|1:Refresco", "COCINA||1:Hamburguesa"}, impresiones)
        Assert.Contains("Carga formato de Comanda Maestra</td><td class=""exito"">OK cargado del Sistema de ", Reimprime(n, "1", impresiones))
        Assert.Equal(5, impresiones.Count)
        ' With no table pending the list is empty, and the click prints nothing.
        Navegador.Filas("UPDATE Comandas SET QueHizo = 99 WHERE QueHizo = 0")
        Try
            Assert.Contains("No encontró nada para imprimir", n.Envia("AuditoriaImpresion.aspx", "Adelante", "Adelante").Html)
        Finally
            Navegador.Filas("UPDATE Comandas SET QueHizo = 0 WHERE QueHizo = 99")
        End Try
    End Sub

    <Fact>
    Sub LaCajaEsLaDeLaEstacionDeLaMesaOLaDeLaSesion()
        Dim n As New Navegador
        n.Ingresa("1234")
        Dim impresiones As List(Of String) = Nothing
        ' Table 4's station has cash register 2, which has no kitchen printer.
        Dim html As String = Reimprime(n, "4", impresiones)
        Assert.Contains("OK Caja no. 2", html)
        Assert.Contains("No encontró nada para imprimir", html)
        Assert.Equal({"CAJA2|* COMANDA MAESTRA *" & vbCrLf & "ALIMENTOS|4:Hamburguesa"}, impresiones)
        ' Barra is in no station: the session's cash register, here the "Desconocida" one, 1.
        n.Envia("EditaProducto.aspx?IdMesa=5&IdProducto=5", "cantidad", "1")
        html = Reimprime(n, "5", impresiones)
        Assert.Contains("OK Caja no. 1", html)
        Assert.Equal({"CAJA||Barra:Pastel"}, impresiones) ' Pastel's own printer wins over its group's
        ' The session's cash register is the one whose Codigo is this machine's hashed MAC address.
        Dim mac As String = NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().Select(Function(i) i.GetPhysicalAddress().ToString()).First(Function(m) m.Trim("0"c) <> "")
        Navegador.Filas("UPDATE Cajas SET Codigo = '" & Convert.ToBase64String(Security.Cryptography.SHA1.HashData(Text.Encoding.Unicode.GetBytes(mac))) & "' WHERE IdCaja = 2")
        Try
            n.Ingresa("1234")
            Assert.Contains("OK Caja no. 2", Reimprime(n, "5", impresiones))
        Finally
            Navegador.Filas("UPDATE Cajas SET Codigo = 'sin-codigo-2' WHERE IdCaja = 2")
        End Try
    End Sub
End Class
