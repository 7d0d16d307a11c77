Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' The pages' helper: the logged-in employee's session, the menu, and the orders and tickets of
''' a table, on the database of My.Settings.InfocajaConnectionString.
''' </summary>
Public Class iPadClass

    Private ReadOnly Property Sesion As SessionState.HttpSessionState
        Get
            Return HttpContext.Current.Session
        End Get
    End Property

    ''' <summary>The value of parameter IdParametro, as Ingreso read it from Parametros.</summary>
    Default Public ReadOnly Property Item(ByVal IdParametro As Integer) As String
        Get
            Return CType(Sesion("s_Parametros"), String())(IdParametro)
        End Get
    End Property

    ''' <summary>Folder of the report files, beside the program.</summary>
    Public ReadOnly Property DirectorioReportes As String
        Get
            Return HttpRuntime.AppDomainAppPath & "Reportes"
        End Get
    End Property

    Private Function Comando(ByVal sql As String, ByVal ParamArray parametros() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, New SqlConnection(My.Settings.InfocajaConnectionString))
        For i As Integer = 0 To parametros.Length - 1 Step 2
            cmd.Parameters.AddWithValue(CStr(parametros(i)), parametros(i + 1))
        Next
        cmd.Connection.Open()
        Return cmd
    End Function

    ''' <summary>Runs the query and gives its first value, or Nothing when it has no rows.</summary>
    Private Function Escalar(ByVal sql As String, ByVal ParamArray parametros() As Object) As Object
        Using cmd As SqlCommand = Comando(sql, parametros), conn As SqlConnection = cmd.Connection
            Dim valor As Object = cmd.ExecuteScalar
            Return If(IsDBNull(valor), Nothing, valor)
        End Using
    End Function

    Private Function Ejecuta(ByVal sql As String, ByVal ParamArray parametros() As Object) As Integer
        Using cmd As SqlCommand = Comando(sql, parametros), conn As SqlConnection = cmd.Connection
            Return cmd.ExecuteNonQuery
        End Using
    End Function

    Private Function Tabla(ByVal sql As String, ByVal ParamArray parametros() As Object) As DataTable
        Dim resultado As New DataTable
        Using cmd As SqlCommand = Comando(sql, parametros), conn As SqlConnection = cmd.Connection
            resultado.Load(cmd.ExecuteReader)
        End Using
        Return resultado
    End Function

    ''' <summary>A notice when the database records a newer version of Movil than this one.</summary>
    Public Function ChecaVersion() As String
        Dim nueva As Version = Nothing, esta As Version = Nothing
        Dim registrada As Object = Escalar("SELECT Version FROM Versiones WHERE Programa = 'Movil'")
        If registrada IsNot Nothing AndAlso Version.TryParse(registrada, nueva) _
            AndAlso Version.TryParse(My.Settings.Version, esta) AndAlso nueva > esta Then
            Return "Hay una nueva versión de Movil: " & registrada
        End If
        Return ""
    End Function

    Public Sub EscribeError(ByVal texto As String, ByVal tipo As String)
        Ejecuta("INSERT INTO Errores (Fecha, Texto, Tipo) VALUES (GETDATE(), @Texto, @Tipo)", "@Texto", texto, "@Tipo", tipo)
    End Sub

    ''' <summary>The logged-in employee's permissions; without a login, an array too short for any page.</summary>
    Public Function ChecaSeguridadEmpleado() As Integer()
        Dim permisos As Integer() = TryCast(Sesion("s_Permisos"), Integer())
        If permisos Is Nothing Then Return New Integer(0) {}
        Return permisos
    End Function

    Public Function Menu() As String
        Return "<ul class=""menu""><li><a href=""Default.aspx"">Inicio</a></li>" _
            & "<li><a href=""AuditoriaImpresion.aspx"">Reimprimir comandas</a></li>" _
            & "<li><a href=""Ingreso.aspx"">Salir</a></li></ul>"
    End Function

    Public Function LeeEstado(ByVal IdEstado As Integer) As String
        Dim valor As Object = Escalar("SELECT Valor FROM Estados WHERE IdEstado = @IdEstado", "@IdEstado", IdEstado)
        Return If(valor Is Nothing, "", CStr(valor))
    End Function

    ''' <summary>The reasons of a correction, one radio button each.</summary>
    Public Function LeeMotivos() As String
        Dim html As String = ""
        For Each motivo As DataRow In Tabla("SELECT IdMotivo, Descripcion FROM Motivos ORDER BY IdMotivo").Rows
            html &= "<li><input type=""radio"" name=""Motivo"" id=""Mo" & motivo("IdMotivo") & """ value=""" & motivo("IdMotivo") & """ />" _
                & "<label for=""Mo" & motivo("IdMotivo") & """>" & HttpUtility.HtmlEncode(motivo("Descripcion")) & "</label></li>"
        Next
        Return html
    End Function

    Public Function SiguienteComandaDeEstaMesa(ByVal IdMesa As Integer) As Integer
        Return CInt(Escalar("SELECT COALESCE(MAX(NumComanda), 0) + 1 FROM Comandas WHERE IdMesa = @IdMesa", "@IdMesa", IdMesa))
    End Function

    ''' <summary>
    ''' From the checked IdModificador values ("3,5"): their codes as "[C3],[C5]" and their
    ''' descriptions one after the other, as EditaProducto reads them back.
    ''' </summary>
    Private Sub LeeModificadores(ByVal Modificadores As String, ByRef Codigos As String, ByRef Descripciones As String)
        Codigos = ""
        Descripciones = ""
        If Modificadores = "" Then Exit Sub
        Dim ids() As String = Modificadores.Split(","c)
        Dim nombres As New List(Of String), parametros As New List(Of Object)
        For i As Integer = 0 To ids.Length - 1
            nombres.Add("@m" & i)
            parametros.AddRange({"@m" & i, CInt(ids(i))})
        Next
        Dim leidos As DataTable = Tabla("SELECT IdModificador, CodigoModificador, Descripcion FROM Modificadores WHERE IdModificador IN (" _
            & String.Join(",", nombres) & ")", parametros.ToArray)
        Dim codigosLeidos As New List(Of String)
        For Each id As String In ids
            For Each m As DataRow In leidos.Select("IdModificador = " & CInt(id))
                codigosLeidos.Add("[" & m("CodigoModificador") & "]")
                Descripciones &= m("Descripcion")
            Next
        Next
        Codigos = String.Join(",", codigosLeidos)
    End Sub

    ''' <summary>Adds the line to the table's order as pending, for the logged-in employee; "" or the error.</summary>
    Public Function MeteOrden(ByVal IdMesa As Integer, ByVal Cantidad As Double, ByVal IdProducto As Integer, ByVal Cantidades As String,
                              ByVal Especial As String, ByVal Tiempo As Integer, ByVal Persona As Integer, ByVal Modificadores As String,
                              ByVal NumComanda As Integer) As String
        Dim codigos As String = "", descripciones As String = ""
        Try
            LeeModificadores(Modificadores, codigos, descripciones)
            Ejecuta("INSERT INTO Comandas (IdMesa, NumComanda, IdProducto, Cantidad, Modificadores, CodigosModificadores, Cantidades, Tiempo, Persona, IdEmpleado, QueHizo, Fecha) " _
                & "VALUES (@IdMesa, @NumComanda, @IdProducto, @Cantidad, @Modificadores, @Codigos, @Cantidades, @Tiempo, @Persona, @IdEmpleado, 0, GETDATE())",
                "@IdMesa", IdMesa, "@NumComanda", NumComanda, "@IdProducto", IdProducto, "@Cantidad", Cantidad,
                "@Modificadores", descripciones & Especial, "@Codigos", codigos, "@Cantidades", Cantidades,
                "@Tiempo", Tiempo, "@Persona", Persona, "@IdEmpleado", CInt(Sesion("s_IdEmpleado")))
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>Corrects the line and leaves it pending again; a quantity of 0 (none posted) keeps the one it had.</summary>
    Public Function CorrigeProducto(ByVal IdMesa As Integer, ByVal Cantidad As Double, ByVal IdProducto As Integer, ByVal Cantidades As String,
                                    ByVal Especial As String, ByVal Tiempo As Integer, ByVal Persona As Integer, ByVal IdComanda As Integer,
                                    ByVal IdEmpleado As Integer, ByVal Modificadores As String) As String
        Dim codigos As String = "", descripciones As String = ""
        Try
            LeeModificadores(Modificadores, codigos, descripciones)
            If Ejecuta("UPDATE Comandas SET Cantidad = CASE WHEN @Cantidad = 0 THEN Cantidad ELSE @Cantidad END, " _
                & "Modificadores = @Modificadores, CodigosModificadores = @Codigos, Cantidades = @Cantidades, Tiempo = @Tiempo, " _
                & "Persona = @Persona, IdEmpleado = @IdEmpleado, QueHizo = 0 WHERE IdComanda = @IdComanda AND IdMesa = @IdMesa AND IdProducto = @IdProducto",
                "@Cantidad", Cantidad, "@Modificadores", descripciones & Especial, "@Codigos", codigos, "@Cantidades", Cantidades,
                "@Tiempo", Tiempo, "@Persona", Persona, "@IdEmpleado", IdEmpleado, "@IdComanda", IdComanda,
                "@IdMesa", IdMesa, "@IdProducto", IdProducto) = 0 Then
                Return "No se encontró la comanda " & IdComanda & " de esta mesa"
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>The package's products, one list item each with its quantity in a text box.</summary>
    Public Function LeeProductosDeUnPaquete(ByVal IdProducto As Integer) As String
        Dim html As String = ""
        For Each p As DataRow In Tabla("SELECT PP.IdProducto, P.NomProducto, PP.Cantidad FROM PaquetesProductos PP " _
            & "INNER JOIN Productos P ON PP.IdProducto = P.IdProducto WHERE PP.IdPaquete = @IdPaquete ORDER BY P.NomProducto",
            "@IdPaquete", IdProducto).Rows
            html &= "<li><label for=""P" & p("IdProducto") & """>" & HttpUtility.HtmlEncode(p("NomProducto")) & "</label> " _
                & "<input class=""texto cantidadPaquete"" type=""text"" size=""3"" id=""P" & p("IdProducto") & """ producto=""" & p("IdProducto") _
                & """ value=""" & p("Cantidad") & """ /></li>"
        Next
        Return html
    End Function

    ''' <summary>The package quantities stored with the line ("IdProducto:Cantidad,...").</summary>
    Public Function LeeComandaPaquete(ByVal IdComanda As Integer) As String
        Dim cantidades As Object = Escalar("SELECT Cantidades FROM Comandas WHERE IdComanda = @IdComanda", "@IdComanda", IdComanda)
        Return If(cantidades Is Nothing, "", CStr(cantidades))
    End Function

    ''' <summary>Points the report's database logon at the server of My.Settings.Servidor.</summary>
    Public Sub RevisaServidorCheque(ByVal reporte As ReportDocument)
        Dim servidor As New SqlConnectionStringBuilder(My.Settings.Servidor)
        reporte.SetDatabaseLogon(servidor.UserID, servidor.Password, servidor.DataSource, servidor.InitialCatalog)
    End Sub

    ''' <summary>The cash register of the station that holds the table, or -1.</summary>
    Public Function TraeCajaDeEstacion(ByVal IdMesa As Integer) As Integer
        Dim caja As Object = Escalar("SELECT E.IdCaja FROM Estaciones E INNER JOIN EstacionesMesas EM ON E.IdEstacion = EM.IdEstacion " _
            & "INNER JOIN Mesas M ON EM.Mesa = M.Mesa WHERE M.IdMesa = @IdMesa", "@IdMesa", IdMesa)
        Return If(caja Is Nothing, -1, CInt(caja))
    End Function

    ''' <summary>
    ''' Prints the table's pending lines that go to the printer: for the regular ticket (maestra 0)
    ''' by the product's or its group's printer on this cash register, for the master ticket the
    ''' lines of the family that the master ticket includes. NumComanda 0 takes every order.
    ''' Returns "" or the error.
    ''' </summary>
    Public Function ImprimeComanda(ByVal reporte As ReportDocument, ByVal IdMesa As Integer, ByVal IdCaja As Integer, ByVal maestra As Integer,
                                            ByVal familia As String, ByVal impresora As String, ByVal NumComanda As Integer) As String
        Dim sql As String = "SELECT C.IdComanda, C.NumComanda, M.Mesa, P.NomProducto, C.Cantidad, C.Modificadores, C.Cantidades, C.Tiempo, C.Persona " _
            & "FROM Comandas C INNER JOIN Productos P ON C.IdProducto = P.IdProducto INNER JOIN Mesas M ON C.IdMesa = M.IdMesa " _
            & "INNER JOIN GrupoProductos G ON P.IdGrupo = G.IdGrupo "
        If maestra = 0 Then
            sql &= "LEFT JOIN ImpresorasPorGrupoProducto IxGP ON G.IdGrupo = IxGP.IdGrupo " _
                & "LEFT JOIN ImpresorasPorCaja IxC ON IxGP.IdImpresora = IxC.IdImpresora AND IxC.IdCaja = @IdCaja " _
                & "LEFT JOIN ImpresorasPorGrupoProducto IxGP1 ON P.IdProducto = IxGP1.IdProducto " _
                & "LEFT JOIN ImpresorasPorCaja IxC1 ON IxGP1.IdImpresora = IxC1.IdImpresora AND IxC1.IdCaja = @IdCaja " _
                & "WHERE CASE WHEN IxC1.NombreEnCaja IS NULL THEN IxC.NombreEnCaja ELSE IxC1.NombreEnCaja END = @Impresora "
        Else
            sql &= "WHERE G.Familia = @Familia AND G.IncluirEnComandaMaestra = 1 "
        End If
        sql &= "AND C.IdMesa = @IdMesa AND C.QueHizo = 0 AND (@NumComanda = 0 OR C.NumComanda = @NumComanda) ORDER BY C.NumComanda, C.IdComanda"
        Try
            reporte.SetDataSource(Tabla(sql, "@IdCaja", IdCaja, "@Impresora", impresora, "@Familia", familia, "@IdMesa", IdMesa, "@NumComanda", NumComanda))
            reporte.PrintOptions.PrinterName = impresora
            reporte.PrintToPrinter(1, False, 0, 0)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function
End Class
