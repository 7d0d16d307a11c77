Imports System.Data
Imports System.Data.SqlClient
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography


Partial Public Class Ingreso
    Inherits System.Web.UI.Page
    Public LaFraseDeEmpleados As String = "FRASE_EMPLEADOS_PLACEHOLDER"
    ''' <summary>
    ''' Takes the U query value when BD is present; within this page it is only written, never read.
    ''' </summary>
    Dim vieneDePHP As Integer = 0
    ''' <summary>
    ''' Runs on every request, postbacks included, so each load rewrites and saves the settings and
    ''' clears the session, leaving the visitor logged out until Adelante_Click fills it again.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The settings serve every user, so a catalog named in the URL (?BD=) is not taken: the
        ' configured database stays, and the visitor logs in with a key of their own.
        My.Settings("Servidor") = My.Settings("InfocajaConnectionString")
        My.Settings.Save()
        If Request.QueryString("BD") IsNot Nothing Then
            ' CInt needs U to be numeric whenever BD is given.
            vieneDePHP = CInt(Request.QueryString("U"))
        End If
        Session.Contents.RemoveAll()
        Version.Text = My.Settings.Version
        Dim iP As New iPadClass
        avisoNuevaVersion.Text = iP.ChecaVersion

    End Sub

    ''' <summary>
    ''' Logs in by the key alone: one query finds the employee and their permissions, then
    ''' parameters, counter values and the register go into session over the same open connection
    ''' before the redirect; an empty key stops before any database work.
    ''' </summary>
    Protected Sub Adelante_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Adelante.Click
        If ClaveTextBox.Text = "" Then
            MensajesLabel.Text = "Clave vacía !!!"
            MensajesLabel.Visible = True
            Exit Sub
        End If
        Dim laConexion As New SqlConnection(My.Settings.InfocajaConnectionString)
        Dim elcomando As New SqlCommand
        Dim elReader As SqlDataReader = Nothing
        With elcomando
            .Connection = laConexion
        End With
        laConexion.Open()
        ' The key is checked against the decrypted column inside SQL, so one row per permission of
        ' the matching active employee comes back; both values travel as parameters, not as query
        ' text.
        elcomando.CommandText = "SELECT * FROM vPermisos WHERE (Inactivo = 0 OR Inactivo IS NULL) AND DecryptByPassPhrase(@Frase, PassEncriptado) = @Clave"
        elcomando.Parameters.Add("@Frase", SqlDbType.VarChar).Value = LaFraseDeEmpleados
        elcomando.Parameters.Add("@Clave", SqlDbType.VarChar).Value = ClaveTextBox.Text
        elReader = elcomando.ExecuteReader
        Dim EmpleadoEncontrado As Integer = 0
        Dim NombreCompletoEmpleado As String = ""
        ' The array has 6001 slots, indexed 0 to 6000, so each IdFuncion must fall in that range,
        ' and a function with no row keeps 0.
        Dim PermisosEmpleados(1000 + 5000) As Integer
        If elReader.HasRows Then
            While elReader.Read
                ' Every returned row belongs to the matched employee, so the last row read sets
                ' the id and name; 0 after the loop means the key matched no one.
                EmpleadoEncontrado = elReader("IdEmpleado")
                NombreCompletoEmpleado = elReader("Nombre") & " " & elReader("Apellidos")
                PermisosEmpleados(elReader("IdFuncion")) = elReader("Permitido")
            End While
        End If
        elReader.Close()
        ' The earlier parameters are cleared so the next command runs without them.
        elcomando.Parameters.Clear()

        elcomando.CommandText = "SELECT * FROM Parametros"
        elReader = elcomando.ExecuteReader
        ' Indexed by IdParametro, which must lie between 0 and 1000; a NULL Valor is stored as an
        ' empty string.
        Dim Parametros(1000) As String
        Dim Valor As String = ""
        If elReader.HasRows Then
            While elReader.Read
                Valor = ""
                If Not IsDBNull(elReader("Valor")) Then
                    Valor = elReader("Valor")
                End If
                Parametros(elReader("IdParametro")) = Valor
            End While
        End If
        elReader.Close()
        ' The register is looked up before the key is judged, so this also runs on failed logins.
        Dim Caja As Dictionary(Of String, String) = BuscaCaja()
        If EmpleadoEncontrado > 0 Then
            ' The session is cleared again so nothing from a prior session survives; client and
            ' unit stay 0 when Numeros lacks row 3 or 4.
            Session.Contents.RemoveAll()
            Session("s_IdCliente") = 0
            Session("s_IdUnidad") = 0
            Session("s_IdEmpleado") = EmpleadoEncontrado
            elcomando.CommandText = "SELECT IdNumero, Valor FROM Numeros WHERE IdNumero IN (3, 4)"
            elReader = elcomando.ExecuteReader
            If elReader.HasRows Then
                While elReader.Read
                    ' Row 3 feeds the client and any other returned row, which by the WHERE can
                    ' only be 4, feeds the unit.
                    If elReader("IdNumero") = 3 Then
                        Session("s_IdCliente") = elReader("Valor")
                    Else
                        Session("s_IdUnidad") = elReader("Valor")
                    End If
                End While
            End If
            elReader.Close()

            Session("s_NombreCompleto") = NombreCompletoEmpleado
            Session("s_Permisos") = PermisosEmpleados
            Session("s_Parametros") = Parametros

            'Inicio - Datos de la caja
            'La lista tiene 3 elementos, si no tiene 3, no encontro la caja
            If Caja.Count = 3 Then
                Session("s_Caja") = CInt(Caja("NoCaja"))
                Session("s_NombreCaja") = Caja("NombreCaja")
                Session("s_IdPrecioEspecial") = CInt(Caja("IdPrecioEspecial"))
            Else
                ' Example: no matching register gives an empty dictionary, so the session falls
                ' back to register 1 named Desconocida with special price 0.
                Session("s_Caja") = 1
                Session("s_NombreCaja") = "Desconocida"
                Session("s_IdPrecioEspecial") = 0
            End If
            'Termina - Datos de la caja

            If laConexion.State = ConnectionState.Open Then
                laConexion.Close()
            End If

            'Campana simple para saber cuando se usa el IT
            Dim iP As New iPadClass
            iP.EscribeError("El usuario " & NombreCompletoEmpleado & " se logeo en Movil versión " & My.Settings.Version, "O")
            'termina

            Response.Redirect("Default.aspx")
        Else
            MensajesLabel.Text = "Clave incorrecta !!!"
            ErrorPanel.Visible = True
            If laConexion.State = ConnectionState.Open Then
                laConexion.Close()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Identifies the register from the web server's own network cards: each non-empty MAC, as hex
    ''' text, is hashed and looked up in Cajas.Codigo, and the first hit adds exactly three keys;
    ''' otherwise the dictionary stays empty.
    ''' </summary>
    Private Function BuscaCaja() As Dictionary(Of String, String)
        'Para encontrar numero de serie y mac address desde Mono y asp.net
        '¿Cual resulta mas SEGURO? ninguno, la consulta viene desde el navegador, siempre vienen falsificadas

        '- Saca la caja que nos calló

        Dim Resultado As New Dictionary(Of String, String)
        Dim ipProperties As IPGlobalProperties = IPGlobalProperties.GetIPGlobalProperties
        Dim nics As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces
        Dim miNic As NetworkInterface
        Dim mac As String
        Dim laConexion As New SqlConnection(My.Settings.InfocajaConnectionString)
        Dim elcomando As New SqlCommand
        Dim elReader As SqlDataReader
        With elcomando
            .CommandType = CommandType.Text
            .Connection = laConexion
        End With
        laConexion.Open()

        For Each miNic In nics
            If miNic.GetPhysicalAddress.ToString <> "" Then
                mac = miNic.GetPhysicalAddress.ToString

                ' Example: a 12-character MAC text becomes 24 UTF-16 bytes, then a 20-byte SHA-1
                ' hash, then a 28-character Base64 code that must equal the stored Codigo.
                Dim macBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(mac)
                Dim encriptado As New SHA1CryptoServiceProvider
                Dim Codigo As String = Convert.ToBase64String(encriptado.ComputeHash(macBytes))

                elcomando.CommandText = "SELECT IdCaja, Descripcion, ImpresoraCheques, ImpresoraFacturas, PaperSize, TieneLectoraDeTarjeta, LeePedidosInternet, IdPrecioEspecial FROM Cajas WHERE Codigo = @Codigo"
                elcomando.Parameters.Clear()
                elcomando.Parameters.AddWithValue("@Codigo", Codigo)
                elReader = elcomando.ExecuteReader
                If elReader.HasRows Then
                    While elReader.Read
                        Resultado.Add("NoCaja", elReader("IdCaja"))
                        Resultado.Add("NombreCaja", elReader("Descripcion"))
                        ' Defaults to 0 so the key exists even when IdPrecioEspecial is NULL.
                        Resultado.Add("IdPrecioEspecial", 0)
                        If Not IsDBNull(elReader("IdPrecioEspecial")) Then
                            Resultado("IdPrecioEspecial") = elReader("IdPrecioEspecial")
                        End If
                        ' Leaves the whole network-card loop after the first matching row, so
                        ' later cards cannot add duplicate keys.
                        Exit For
                    End While
                End If
                elReader.Close()
            End If
        Next
        laConexion.Close()
        Return Resultado
    End Function

End Class
