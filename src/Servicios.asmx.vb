' Adds, changes or removes rows in the Estaciones and EstacionesMesas tables through
' script-callable web methods, and reports each outcome as a JSON string. Each data method opens
' the shared conn, points the shared cmd at it and runs one SQL branch chosen by its integer
' flags. Failures are stored in a Dictionary under "huboError" instead of being thrown. Every
' branch ends at the Siguiente label, which closes the connection and serializes the dictionary
' with js. An empty "huboError" means no error was caught.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient

Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.Collections.Generic

''' <summary>
''' ScriptService and the ResponseFormat.Json attributes below let browser script call these
''' methods, which return text already serialized by js.
''' </summary>
<WebService(Namespace:="http://tempuri.org/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ScriptService()> _
Public Class Servicios
    Inherits System.Web.Services.WebService

    '--Control de accesos a Bases de Datos
    '--===================================
    Dim conn As New SqlConnection(My.Settings.InfocajaConnectionString)
    Dim conn01 As New SqlConnection(My.Settings.InfocajaConnectionString)

    '--Variables del Proceso
    '--=====================
    Dim cmd As New SqlCommand
    Dim cmd01 As New SqlCommand
    Dim reader As SqlDataReader = Nothing
    Dim reader01 As SqlDataReader = Nothing
    Dim js As JavaScriptSerializer = New JavaScriptSerializer()

    <WebMethod()> _
    Public Function HelloWorld(Mensaje As String) As String
        Return Mensaje
    End Function

    ''' <summary>
    ''' Picks one action. esAlta = 1 inserts; otherwise any nonzero esBaja deletes; otherwise the
    ''' row is updated. For example, esAlta = 0 with esBaja = 2 still deletes, because the Integer
    ''' is read as True. esAlta = 1 wins even when esBaja is also 1.
    ''' </summary>
    <WebMethod()> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function ActualizaEstacion(esAlta As Integer, esBaja As Integer, idEstacion As Integer, descripcion As String, idCaja As Integer) As String

        Dim mensajes As New Dictionary(Of String, String)
        mensajes.Add("huboError", "")

        cmd.Connection = conn
        conn.Open()

        If esAlta = 1 Then

            ' A count above zero records the duplicate message and jumps past the INSERT.
            cmd.CommandText = "SELECT COUNT(*) as Existe FROM Estaciones WHERE IdEstacion = " & idEstacion
            Try
                If CInt(cmd.ExecuteScalar) > 0 Then
                    mensajes("huboError") = "Este número de estación ya existe !!!"
                    GoTo Siguiente
                End If

                cmd.CommandText = "INSERT Estaciones(IdEstacion, Descripcion, IdCaja) " & _
                                  "VALUES(" & _
                                  idEstacion & "," & _
                                  "@descripcion," & _
                                  idCaja & _
                                  ");"
                ' A null descripcion is stored as an empty string.
                cmd.Parameters.AddWithValue("@descripcion", If(descripcion, ""))
                Try
                    cmd.ExecuteNonQuery()
                    mensajes.Add("mensaje", "Estación dada de alta !!!")
                Catch ex As Exception
                    mensajes("huboError") = "Error al dar de alta la Estación:<br>" & ex.Message
                    GoTo Siguiente
                End Try
            Catch ex As Exception
                mensajes("huboError") = "Error al leer Estaciones<br>" & ex.Message
                GoTo Siguiente
            End Try

        ElseIf esBaja Then

            ' Both deletes run as one batch in a single ExecuteNonQuery, so the station's
            ' EstacionesMesas rows go before the station row itself. On success the result carries
            ' "regresa" with a page name instead of "mensaje".
            cmd.CommandText = "DELETE EstacionesMesas WHERE IdEstacion = " & idEstacion & "; " & _
                              "DELETE Estaciones WHERE IdEstacion = " & idEstacion
            Try
                cmd.ExecuteNonQuery()
                mensajes.Add("regresa", "Estaciones.aspx")
            Catch ex As Exception
                mensajes("huboError") = "Error al eliminar la Estación " & idEstacion & "<br>" & ex.Message
                GoTo Siguiente
            End Try

        Else

            cmd.CommandText = "UPDATE Estaciones SET " & _
                              "Descripcion = @descripcion, IdCaja = " & idCaja & _
                              " WHERE IdEstacion = " & idEstacion
            cmd.Parameters.AddWithValue("@descripcion", If(descripcion, ""))
            Try
                cmd.ExecuteNonQuery()
                mensajes.Add("mensaje", "Estación modificada !!!")
            Catch ex As Exception
                mensajes("huboError") = "Error al modificar Estación " & idEstacion & "<br>" & ex.Message
                GoTo Siguiente
            End Try

        End If

        ' -- Cerrar conexiones y regresa valores
Siguiente:
        ' Every branch and every caught error reaches this point, so the connection opened above
        ' is closed before returning.
        If conn.State = ConnectionState.Open Then
            conn.Close()
        End If

        Return js.Serialize(mensajes)

    End Function

    ''' <summary>
    ''' esBaja = 1 deletes one EstacionesMesas row by idEstacionMesa. Any other value adds mesa to
    ''' idEstacion, after checking that the mesa is not already on a station.
    ''' </summary>
    <WebMethod()> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function ActualizaEstacionMesa(esBaja As Integer, idEstacion As Integer, mesa As String, idEstacionMesa As Integer) As String

        Dim mensajes As New Dictionary(Of String, String)
        mensajes.Add("huboError", "")
        mensajes.Add("mensaje", "")

        cmd.Connection = conn
        conn.Open()

        If esBaja <> 1 Then

            cmd.CommandText = "SELECT CASE WHEN IdEstacion IS NULL THEN -1 ELSE IdEstacion END FROM EstacionesMesas WHERE Mesa = @mesa"
            cmd.Parameters.AddWithValue("@mesa", If(mesa, ""))
            Dim idEstacionOriginal As Integer = -1
            Try
                ' ExecuteScalar gives Nothing when no row matches the mesa, which converts to 0. A
                ' row with a null IdEstacion gives -1 from the CASE. Only a value above zero, such
                ' as 3, blocks the insert and names station 3 in the message.
                idEstacionOriginal = cmd.ExecuteScalar
                If idEstacionOriginal > 0 Then
                    ' mesa is HTML-encoded in every message because the strings carry <br> and
                    ' <li> markup.
                    mensajes("huboError") = "La mesa " & HttpUtility.HtmlEncode(mesa) & " ya está en la Estación " & idEstacionOriginal
                    GoTo Siguiente
                End If

                ' The INSERT reuses the @mesa parameter added for the lookup, which cmd still
                ' holds.
                cmd.CommandText = "INSERT EstacionesMesas(IdEstacion, Mesa) VALUES(" & idEstacion & "," & "@mesa)"
                cmd.ExecuteNonQuery()
                mensajes("mensaje") = "Mesa " & HttpUtility.HtmlEncode(mesa) & " agregada a la Estación !!!"
                ' "agrega" holds a list item for the new mesa, and "quita" = "SI" below marks a
                ' removal; each key is set only after its statement succeeds.
                mensajes("agrega") = "<li>" & HttpUtility.HtmlEncode(mesa) & "</li>"
            Catch ex As Exception
                mensajes("huboError") = "Error al agregar la Mesa " & HttpUtility.HtmlEncode(mesa) & "<br>" & ex.Message
                GoTo Siguiente
            End Try

        Else

            cmd.CommandText = "DELETE EstacionesMesas WHERE IdEstacionMesa = " & idEstacionMesa
            Try
                cmd.ExecuteNonQuery()
                mensajes("quita") = "SI"
            Catch ex As Exception
                mensajes("huboError") = "Error al eliminar Mesa<br>" & ex.Message
                GoTo Siguiente
            End Try

        End If

Siguiente:
        If conn.State = ConnectionState.Open Then
            conn.Close()
        End If

        Return js.Serialize(mensajes)

    End Function
End Class
