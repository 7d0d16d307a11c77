' Stand-in for the Crystal Reports engine and the printers: it renders nothing.
' A report is its text objects and its database logon. SaveAs and Load keep them in the file
' given as plain JSON ({"Textos": {...}, "Logon": {...}}), and printing writes one JSON file per
' print into the spool folder (environment variable CRYSTAL_SPOOL, else <temp>/crystal-spool)
' with the printer, the logon, the text objects and the rows that the program handed to the report.
Imports System.IO
Imports System.Web.Script.Serialization

Namespace CrystalDecisions.[Shared]
    Public Class ExportOptions
    End Class

    Public Class RequestContext
    End Class
End Namespace

Namespace CrystalDecisions.ReportSource
    Public Interface ICachedReport
        Function CreateReport() As Global.CrystalDecisions.CrystalReports.Engine.ReportDocument
        Function GetCustomizedCacheKey(request As Global.CrystalDecisions.Shared.RequestContext) As String
        Property IsCacheable As Boolean
        Property ShareDBLogonInfo As Boolean
        Property CacheTimeOut As TimeSpan
    End Interface

    Public NotInheritable Class CachedReportConstants
        Public Shared ReadOnly DEFAULT_TIMEOUT As TimeSpan = TimeSpan.FromMinutes(20)
    End Class
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class ReportObject
        Public Property Name As String
    End Class

    Public Class TextObject
        Inherits ReportObject
        Public Property Text As String = ""
    End Class

    Public Class ReportObjects
        Inherits ObjectModel.KeyedCollection(Of String, ReportObject)
        Protected Overrides Function GetKeyForItem(item As ReportObject) As String
            Return item.Name
        End Function
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property ReportObjects As New ReportObjects
    End Class

    Public Class PrintOptions
        Public Property PrinterName As String = ""
    End Class

    Public Class ReportDocument
        Inherits ComponentModel.Component
        Private Shared impresiones As Integer
        Private logon As New Dictionary(Of String, String)
        Private datos As DataTable
        Public ReadOnly Property ReportDefinition As New ReportDefinition
        Public ReadOnly Property PrintOptions As New PrintOptions

        Public Sub Load(filename As String)
            LeeTextos(File.OpenRead(filename))
        End Sub

        Protected Sub LeeTextos(archivo As Stream)
            Dim reporte As Dictionary(Of String, Dictionary(Of String, String))
            Using lector As New StreamReader(archivo)
                reporte = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Dictionary(Of String, String)))(lector.ReadToEnd())
            End Using
            ReportDefinition.ReportObjects.Clear()
            For Each t In reporte("Textos")
                ReportDefinition.ReportObjects.Add(New TextObject With {.Name = t.Key, .Text = t.Value})
            Next
            If reporte.ContainsKey("Logon") Then logon = reporte("Logon")
        End Sub

        Private Function Textos() As Dictionary(Of String, String)
            Dim r As New Dictionary(Of String, String)
            For Each o As TextObject In ReportDefinition.ReportObjects
                r(o.Name) = o.Text
            Next
            Return r
        End Function

        ''' <summary>
        ''' useObjectFormat is ignored here; only the text objects and the logon are written.
        ''' </summary>
        Public Sub SaveAs(filename As String, useObjectFormat As Boolean)
            File.WriteAllText(filename, New JavaScriptSerializer().Serialize(New Dictionary(Of String, Object) From {{"Textos", Textos()}, {"Logon", logon}}))
        End Sub

        ''' <summary>
        ''' Stores only the server and the database and ignores the user and password, whereas the
        ''' Crystal Reports engine uses those credentials to log on to the database.
        ''' </summary>
        Public Sub SetDatabaseLogon(user As String, password As String, server As String, database As String)
            logon("Servidor") = server
            logon("BaseDeDatos") = database
        End Sub

        Public Sub SetDataSource(dataTable As DataTable)
            datos = dataTable
        End Sub

        ''' <summary>
        ''' Copies are only recorded, and collated, startPageN and endPageN are ignored. Nothing
        ''' reaches a printer, unlike the Crystal Reports engine, which prints the report.
        ''' </summary>
        Public Sub PrintToPrinter(nCopies As Integer, collated As Boolean, startPageN As Integer, endPageN As Integer)
            Dim filas As New List(Of Dictionary(Of String, Object))
            If datos IsNot Nothing Then
                For Each fila As DataRow In datos.Rows
                    Dim f As New Dictionary(Of String, Object)
                    For Each c As DataColumn In datos.Columns
                        f(c.ColumnName) = If(IsDBNull(fila(c)), Nothing, fila(c))
                    Next
                    filas.Add(f)
                Next
            End If
            Dim impresion As New Dictionary(Of String, Object) From {
                {"Impresora", PrintOptions.PrinterName}, {"Copias", nCopies}, {"Logon", logon},
                {"Textos", Textos()}, {"Filas", filas}}
            Dim carpeta As String = If(Environment.GetEnvironmentVariable("CRYSTAL_SPOOL"), Path.Combine(Path.GetTempPath(), "crystal-spool"))
            Directory.CreateDirectory(carpeta)
            Dim nombre As String = DateTime.Now.ToString("yyyyMMddHHmmssfff") & "-" & Threading.Interlocked.Increment(impresiones) & ".json"
            File.WriteAllText(Path.Combine(carpeta, nombre), New JavaScriptSerializer().Serialize(impresion))
        End Sub
    End Class

    ''' <summary>A report compiled into the program: its text objects come from the resource
    ''' named after the class with ".rpt", in the class's own assembly.</summary>
    Public Class ReportClass
        Inherits ReportDocument
        Public Sub New()
            LeeTextos(Me.GetType().Assembly.GetManifestResourceStream(Me.GetType().FullName & ".rpt"))
        End Sub
    End Class
End Namespace
