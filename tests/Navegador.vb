Imports System.Text.Json

''' <summary>
''' A browser for the tests against the started program (MOVIL_URL, else http://127.0.0.1:8080/):
''' keeps the session cookie, follows no redirect, and posts a page's form as a browser does. The
''' database is the stand-in's file under run/.
''' </summary>
Public Class Navegador
    Public Shared ReadOnly Raiz As String = BuscaRaiz(AppContext.BaseDirectory)
    Private ReadOnly cliente As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer}) With {
        .BaseAddress = New Uri(If(Environment.GetEnvironmentVariable("MOVIL_URL"), "http://127.0.0.1:8080/")), .Timeout = TimeSpan.FromMinutes(2)}
    ''' <summary>The page that the pages opened next say they come from.</summary>
    Public Referer As String

    Public Class Respuesta
        Public Destino As String
        Public Html As String
    End Class

    Private Shared Function BuscaRaiz(carpeta As String) As String
        Return If(File.Exists(Path.Combine(carpeta, "start.sh")), carpeta, BuscaRaiz(Path.GetDirectoryName(carpeta.TrimEnd("/"c))))
    End Function

    Private Function Manda(peticion As HttpRequestMessage) As Respuesta
        Dim r As HttpResponseMessage = cliente.Send(peticion)
        Return New Respuesta With {.Destino = r.Headers.Location?.OriginalString, .Html = WebUtility.HtmlDecode(r.Content.ReadAsStringAsync().Result)}
    End Function

    Public Function Abre(url As String) As Respuesta
        Dim peticion As New HttpRequestMessage(HttpMethod.Get, url)
        If Referer IsNot Nothing Then peticion.Headers.Referrer = New Uri(cliente.BaseAddress, Referer)
        Return Manda(peticion)
    End Function

    ''' <summary>Posts the fields (name, value, name, value, ...) as they are.</summary>
    Public Function EnviaCampos(url As String, campos As IEnumerable(Of String)) As Respuesta
        Dim pares = campos.Where(Function(c, i) i Mod 2 = 0).Zip(campos.Where(Function(c, i) i Mod 2 = 1), Function(n, v) KeyValuePair.Create(n, v))
        Return Manda(New HttpRequestMessage(HttpMethod.Post, url) With {.Content = New FormUrlEncodedContent(pares)})
    End Function

    ''' <summary>Opens the page, then posts its form: its hidden fields, with the fields given in
    ''' place of those of the same name.</summary>
    Public Function Envia(url As String, ParamArray campos() As String) As Respuesta
        Return EnviaCampos(url, Formulario(Abre(url).Html, campos))
    End Function

    Public Shared Function Formulario(html As String, campos() As String) As IEnumerable(Of String)
        Dim dados = campos.Where(Function(c, i) i Mod 2 = 0).ToList()
        Return Regex.Matches(html, "<input (?=[^>]*type=""hidden"")(?=[^>]*name=""(\w+)"")(?=[^>]*value=""([^""]*)"")?") _
            .Where(Function(m) Not dados.Contains(m.Groups(1).Value)).SelectMany(Function(m) {m.Groups(1).Value, m.Groups(2).Value}).Concat(campos)
    End Function

    Public Function Ingresa(clave As String) As Respuesta
        Return Envia("Ingreso.aspx", "ClaveTextBox", clave, "Adelante", "Adelante")
    End Function

    ''' <summary>Calls a web service method as the station pages do; gives what it returned in "d".</summary>
    Public Function Servicio(metodo As String, json As String) As JsonElement
        Dim r = cliente.PostAsync("Servicios.asmx/" & metodo, New StringContent(json, Text.Encoding.UTF8, "application/json")).Result
        Dim d As JsonElement = JsonDocument.Parse(r.Content.ReadAsStringAsync().Result).RootElement.GetProperty("d")
        Return If(d.GetString().StartsWith("{"), JsonDocument.Parse(d.GetString()).RootElement, d)
    End Function

    ''' <summary>The rows of a query on the program's database, each as its values.</summary>
    Public Shared Function Filas(sql As String) As List(Of Object())
        Using conn As New SqliteConnection("Data Source=" & Path.Combine(Raiz, "run", "datos", "Infocaja.db"))
            conn.Open()
            Dim cmd As SqliteCommand = conn.CreateCommand()
            cmd.CommandText = sql
            Dim resultado As New List(Of Object())
            Using rd As SqliteDataReader = cmd.ExecuteReader()
                Do While rd.Read()
                    Dim f(rd.FieldCount - 1) As Object
                    rd.GetValues(f)
                    resultado.Add(f)
                Loop
            End Using
            Return resultado
        End Using
    End Function
End Class
