' Lets a user pick a table that still has pending order lines and sends those lines to printers
' through Crystal Reports, reporting each step as a row of an HTML table. Page_Load first checks
' the array from iP.ChecaSeguridadEmpleado and may redirect to Ingreso.aspx. On the first request
' only, it fills the table list from orders with QueHizo = 0. Adelante_Click opens one connection,
' makes sure Comanda.rpt and ComandaMaestra.rpt exist in iP.DirectorioReportes, and finds the
' caja. It then prints one order per printer and, when iP(48) or iP(49) allow, master orders for
' families A and B, appending every outcome to resultado.
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine

Public Class AuditoriaImpresion
    Inherits System.Web.UI.Page

    Protected WithEvents mainsubmenu As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Each item shows the Mesa text and carries IdMesa as its value, which Adelante_Click converts
    ''' to an Integer.
    ''' </summary>
    Protected WithEvents lasMesas As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Adelante As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Collects the step-by-step status rows; both methods write messages here.
    ''' </summary>
    Protected WithEvents resultado As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    ''' <summary>
    ''' Created with each page instance, so Page_Load and Adelante_Click share it only within one
    ''' request.
    ''' </summary>
    Private iP As New iPadClass

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' When the upper bound of the returned array is 100 or less, the user is sent to
        ' Ingreso.aspx; Response.Redirect with one argument ends the response, so nothing after it
        ' runs.
        If iP.ChecaSeguridadEmpleado.GetUpperBound(0) <= 100 Then
            Response.Redirect("Ingreso.aspx")
        End If

        mainsubmenu.InnerHtml = iP.Menu
        ' The list is filled only on the first request; on postbacks its items come back from view
        ' state, so the selection the user made survives.
        If Not IsPostBack Then
            Dim laConexion As New SqlConnection(My.Settings.InfocajaConnectionString)
            Dim elcomando As New SqlCommand
            Dim elReader As SqlDataReader = Nothing

            elcomando.Connection = laConexion

            ' DISTINCT gives one entry per table even when that table has many pending order lines
            ' (QueHizo = 0).
            elcomando.CommandText = "SELECT DISTINCT M.IdMesa, Mesa FROM Mesas M INNER JOIN Comandas C ON M.IdMesa = C.IdMesa WHERE QueHizo = 0"
            lasMesas.Items.Clear()
            Try
                laConexion.Open()
                elReader = elcomando.ExecuteReader
                If (elReader.HasRows) Then
                    Do While elReader.Read
                        lasMesas.Items.Add(New System.Web.UI.WebControls.ListItem(elReader("Mesa"), elReader("IdMesa")))
                    Loop
                End If
                laConexion.Close()
            Catch ex As Exception
                ' A read failure leaves the list empty, which Adelante_Click then reports as
                ' nothing to print.
                resultado.InnerHtml = "<p>Error al leer Mesas:</p><p>" & ex.Message & "</p>"
                If laConexion.State = ConnectionState.Open Then
                    laConexion.Close()
                End If
            End Try
        End If
    End Sub


    Protected Sub Adelante_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Adelante.Click
        ' If no table has pending orders the list is empty, and there is nothing to print.
        If lasMesas.SelectedValue = "" Then
            resultado.InnerHtml = "<p>No encontró nada para imprimir</p>"
            Exit Sub
        End If
        ' The selected value is an IdMesa, so CInt succeeds for any item that Page_Load added.
        Dim laMesa As Integer = CInt(lasMesas.SelectedValue)
        resultado.InnerHtml = ""
        Dim laConexion As New SqlConnection(My.Settings.InfocajaConnectionString)
        Dim elcomando As New SqlCommand
        Dim elReader As SqlDataReader

        elcomando.Connection = laConexion
        elcomando.CommandType = CommandType.Text

        ' Each step adds a row with a description cell and a status cell styled exito or fracaso;
        ' the rows get their table tag when a connection failure exits or at the end of the
        ' method.
        resultado.InnerHtml = "<tr><td>Abre conección con el servidor</td>"
        Try
            laConexion.Open()
            resultado.InnerHtml &= "<td class=""exito"">OK</td></tr>"
        Catch ex As Exception
            resultado.InnerHtml &= "<td class=""fracaso"">Error: " & ex.Message & "</td></tr>"
            resultado.InnerHtml = "<table>" & resultado.InnerHtml & "</table>"
            Exit Sub
        End Try

        'si tiene el crap EL formato de comanda, mandar imprimir, si no, generarlo desde el programador
        Dim ReporteComandaCrystal As ReportDocument = Nothing
        Dim ReporteComandaMaestraCrystal As ReportDocument = Nothing

        resultado.InnerHtml &= "<tr><td>Carga formato de Comanda</td>"
        Dim resp As String = "OK cargado del Sistema de " & iP.DirectorioReportes
        ' When Comanda.rpt is not yet on disk, it is built from the Comanda report class, passed
        ' to iP.RevisaServidorCheque, saved there and disposed, so later requests load the file
        ' instead. In both cases the report that prints is the one loaded from disk; resp only
        ' tells which path was taken.
        If Not My.Computer.FileSystem.FileExists(iP.DirectorioReportes & "\Comanda.rpt") Then
            Dim TempComandaCrystal As ReportDocument = New Comanda

            ' The directory is created before SaveAs, because saving into a missing folder would
            ' fail.
            If (Not My.Computer.FileSystem.DirectoryExists(iP.DirectorioReportes)) Then
                My.Computer.FileSystem.CreateDirectory(iP.DirectorioReportes)
            End If
            iP.RevisaServidorCheque(TempComandaCrystal)
            TempComandaCrystal.SaveAs(iP.DirectorioReportes & "\Comanda.rpt", False)
            TempComandaCrystal.Dispose()
            resp = "OK cargado del Sistema"
        End If
        ReporteComandaCrystal = New ReportDocument
        ReporteComandaCrystal.Load(iP.DirectorioReportes & "\Comanda.rpt")

        resultado.InnerHtml &= "<td class=""exito"">" & resp & "</td></tr>"

        resultado.InnerHtml &= "<tr><td>Carga formato de Comanda Maestra</td>"
        resp = "OK cargado del Sistema de " & iP.DirectorioReportes
        ' Same load-or-create sequence as for Comanda.rpt, applied to the master order layout.
        If Not My.Computer.FileSystem.FileExists(iP.DirectorioReportes & "\ComandaMaestra.rpt") Then
            Dim TempComandaMaestraCrystal As ReportDocument = New ComandaMaestra

            If (Not My.Computer.FileSystem.DirectoryExists(iP.DirectorioReportes)) Then
                My.Computer.FileSystem.CreateDirectory(iP.DirectorioReportes)
            End If
            iP.RevisaServidorCheque(TempComandaMaestraCrystal)
            TempComandaMaestraCrystal.SaveAs(iP.DirectorioReportes & "\ComandaMaestra.rpt", False)
            TempComandaMaestraCrystal.Dispose()
            resp = "OK cargado del Sistema"
        End If
        ReporteComandaMaestraCrystal = New ReportDocument
        ReporteComandaMaestraCrystal.Load(iP.DirectorioReportes & "\ComandaMaestra.rpt")

        resultado.InnerHtml &= "<td class=""exito"">" & resp & "</td></tr>"

        ' Clears the Text3 object of the regular order layout; the master layout reuses Text3 for
        ' its family heading below.
        CType(ReporteComandaCrystal.ReportDefinition.ReportObjects.Item("Text3"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = ""

        resultado.InnerHtml &= "<tr><td>Busca Estación de la Caja</td>"
        ' A negative result falls back to the s_Caja session value when one exists; with no
        ' session value the negative number is used as is in the printer queries.
        Dim IdCaja As Integer = iP.TraeCajaDeEstacion(laMesa)

        If IdCaja < 0 AndAlso Session("s_Caja") IsNot Nothing Then
            IdCaja = CInt(Session("s_Caja"))
        End If

        resultado.InnerHtml &= "<td class=""exito"">OK Caja no. " & CStr(IdCaja) & "</td></tr>"

        resultado.InnerHtml &= "<tr><td>Ejecuta query para imprimir:</td>"
        ' Resolves one printer name per pending line of this table, restricted to printers of this
        ' IdCaja. A product-level mapping (IxGP1 on IdProducto) wins over the group mapping (IxGP
        ' on IdGrupo). Lines with neither are dropped, and DISTINCT leaves one row per printer.
        ' For example, a product whose group maps to Cocina but which maps itself to Barra goes to
        ' Barra only.
        elcomando.CommandText = "SELECT DISTINCT CASE WHEN IxC1.NombreEnCaja IS NULL THEN IxC.NombreEnCaja ELSE IxC1.NombreEnCaja END as NombreEnCaja " & _
        "FROM Comandas C  INNER JOIN Productos P ON C.IdProducto = P.IdProducto " & _
        " INNER JOIN GrupoProductos G ON P.IdGrupo = G.IdGrupo " & _
        " LEFT JOIN ImpresorasPorGrupoProducto IxGP ON G.IdGrupo = IxGP.IdGrupo " & _
        " LEFT JOIN ImpresorasPorCaja IxC ON IxGP.IdImpresora = IxC.IdImpresora " & _
        "AND IxC.IdCaja = " & IdCaja.ToString & _
        "LEFT JOIN ImpresorasPorGrupoProducto IxGP1 ON P.IdProducto = IxGP1.IdProducto " & _
        "LEFT JOIN ImpresorasPorCaja IxC1 ON IxGP1.IdImpresora = IxC1.IdImpresora " & _
        "AND IxC1.IdCaja = " & IdCaja.ToString & _
        " WHERE C.IdMesa = " & laMesa & " AND C.QueHizo = 0 " & _
        "AND CASE WHEN IxC1.NombreEnCaja IS NULL THEN IxC.NombreEnCaja ELSE IxC1.NombreEnCaja END IS NOT NULL "

        Try
            elReader = elcomando.ExecuteReader
            If elReader.HasRows Then
                resultado.InnerHtml &= "<td class=""exito"">OK</td></tr>"
                Do While elReader.Read
                    resultado.InnerHtml &= "<tr><td>Imprimiendo Comanda en:<br>" & elReader("NombreEnCaja") & "</td>"
                    ' The same report object is printed once per printer row, passing 0 and an
                    ' empty family, unlike the master calls below, which pass 1 and A or B.
                    resp = iP.ImprimeComanda(ReporteComandaCrystal, laMesa, IdCaja, 0, "", elReader("NombreEnCaja").ToString, 0)
                    ' A nonempty return from ImprimeComanda is taken as the error
                    ' message.
                    If resp.Length > 0 Then
                        resultado.InnerHtml &= "<td class=""fracaso"">Error al imprimir Comanda:<br>" & resp & "</td></tr>"
                    Else
                        resultado.InnerHtml &= "<td class=""exito"">OK</td></tr>"
                    End If
                Loop
            Else
                ' When no printer is resolved, the generated query text is shown in the status
                ' cell.
                resultado.InnerHtml &= "<td class=""fracaso"">No encontró nada para imprimir<br>" & elcomando.CommandText & "</td></tr>"
            End If
            elReader.Close()
        Catch ex As Exception
            resultado.InnerHtml &= "<td class=""fracaso"">Error al imprimir Comanda:<br>" & ex.Message & "</td></tr>"
        End Try

        'imprimir comanda maestra de alimentos si debe y si hay

        If iP(48) <> "0" Then
            ' Runs only when iP(48) is not "0". First counts pending family A lines marked
            ' IncluirEnComandaMaestra, then looks for printers of this caja whose
            ' ImprimeComandaMaestra text contains A.
            resultado.InnerHtml &= "<tr><td>Imprimiendo Comanda Maestra de Alimentos</td>"
            ' Sets the heading for food; the bebidas step overwrites this same object with its own
            ' heading.
            CType(ReporteComandaMaestraCrystal.ReportDefinition.ReportObjects.Item("Text3"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = "* COMANDA MAESTRA *" & vbCrLf & "ALIMENTOS"
            elcomando.CommandText = "SELECT COUNT(IdComanda) FROM Comandas C INNER JOIN Productos P ON C.IdProducto = P.IdProducto INNER JOIN GrupoProductos G ON G.IdGrupo = P.IdGrupo WHERE IdMesa = " & laMesa & " AND QueHizo = 0 AND Familia = 'A' AND IncluirEnComandaMaestra = 1 "
            Try
                ' The scalar count is compared with 0 through late binding, so a zero count skips
                ' the printer lookup and reports no food.
                If elcomando.ExecuteScalar <> 0 Then
                    elcomando.CommandText = "SELECT NombreEnCaja FROM Impresoras " & _
                        " INNER JOIN ImpresorasPorCaja AS IxC ON Impresoras.IdImpresora = IxC.IdImpresora AND IxC.IdCaja = " & IdCaja.ToString & " WHERE CHARINDEX('A',ImprimeComandaMaestra) > 0 "
                    elReader = elcomando.ExecuteReader
                    If elReader.HasRows Then
                        ' resp is reset and every print result is appended to it, so a single
                        ' failing print makes it nonempty and the error cell may join several
                        ' messages.
                        resp = ""
                        Do While elReader.Read
                            ' One pass per printer for each copy counted by iP(48). For example,
                            ' iP(48) = "2" with two matching printers gives four prints.
                            For j As Integer = 1 To CInt(iP(48))
                                resp &= iP.ImprimeComanda(ReporteComandaMaestraCrystal, laMesa, IdCaja, 1, "A", elReader("NombreEnCaja").ToString, 0)
                            Next
                        Loop
                        If resp.Length > 0 Then
                            resultado.InnerHtml &= "<td class=""fracaso"">Error al imprimir Comanda Maestra de Alimentos:<br>" & resp & "</td></tr>"
                        Else
                            resultado.InnerHtml &= "<td class=""exito"">OK</td></tr>"
                        End If
                    Else
                        resultado.InnerHtml &= "<td class=""exito"">No hay Alimentos en esta Comanda</td></tr>"
                    End If
                    elReader.Close()
                Else
                    resultado.InnerHtml &= "<td class=""exito"">No hay Alimentos en esta Comanda</td></tr>"
                End If
            Catch ex As Exception
                resultado.InnerHtml &= "<td class=""fracaso"">Error al imprimir Comanda Maestra de Alimentos<br>" & ex.Message & "</td></tr>"
            End Try
        End If
        'imprimir comanda maestra de bebidas si debe y si hay

        If iP(49) <> "0" Then
            ' Mirrors the food step with family B, the count from iP(49), and a printer filter on
            ' B.
            resultado.InnerHtml &= "<tr><td>Imprimiendo Comanda Maestra de Bebidas</td>"
            CType(ReporteComandaMaestraCrystal.ReportDefinition.ReportObjects.Item("Text3"), CrystalDecisions.CrystalReports.Engine.TextObject).Text = "* COMANDA MAESTRA *" & vbCrLf & "BEBIDAS"
            elcomando.CommandText = "SELECT COUNT(IdComanda) FROM Comandas C INNER JOIN Productos P ON C.IdProducto = P.IdProducto INNER JOIN GrupoProductos G ON G.IdGrupo = P.IdGrupo WHERE IdMesa = " & laMesa & " AND QueHizo = 0 AND Familia = 'B' AND IncluirEnComandaMaestra = 1 "
            Try
                If elcomando.ExecuteScalar <> 0 Then
                    elcomando.CommandText = "SELECT NombreEnCaja FROM Impresoras " & _
                        "INNER JOIN ImpresorasPorCaja AS IxC ON Impresoras.IdImpresora = IxC.IdImpresora AND IxC.IdCaja = " & IdCaja.ToString & " WHERE CHARINDEX('B',ImprimeComandaMaestra) > 0 "
                    elReader = elcomando.ExecuteReader
                    If elReader.HasRows Then
                        resp = ""
                        Do While elReader.Read
                            ' Prints CInt(iP(49)) copies per matching printer; for example, a
                            ' value of 3 with one printer gives three prints.
                            For j As Integer = 1 To CInt(iP(49))
                                resp &= iP.ImprimeComanda(ReporteComandaMaestraCrystal, laMesa, IdCaja, 1, "B", elReader("NombreEnCaja").ToString, 0)
                            Next
                        Loop
                        If resp.Length > 0 Then
                            resultado.InnerHtml &= "<td class=""fracaso"">Error al imprimir Comanda Maestra de Bebidas:<br>" & resp & "</td></tr>"
                        Else
                            resultado.InnerHtml &= "<td class=""exito"">OK</td></tr>"
                        End If
                    Else
                        resultado.InnerHtml &= "<td class=""exito"">No hay Bebidas en esta Comanda</td></tr>"
                    End If
                    elReader.Close()
                Else
                    resultado.InnerHtml &= "<td class=""exito"">No hay Bebidas en esta Comanda</td></tr>"
                End If
            Catch ex As Exception
                resultado.InnerHtml &= "<td class=""fracaso"">Error al imprimir Comanda Maestra de Bebidas<br>" & ex.Message & "</td></tr>"
            End Try

        End If

        ' The reader steps catch their own errors, so the connection is closed and both reports
        ' are released here after all of them.
        If laConexion.State = ConnectionState.Open Then
            laConexion.Close()
        End If
        ' Both reports are disposed after all printing, because each is loaded once and reused
        ' across every printer and copy.
        ReporteComandaCrystal.Dispose()
        ReporteComandaMaestraCrystal.Dispose()
        ' Wraps all collected rows in a single bordered table for display.
        resultado.InnerHtml = "<table border=""1"">" & resultado.InnerHtml & "</table>"
    End Sub
End Class
