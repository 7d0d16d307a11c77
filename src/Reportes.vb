Imports CrystalDecisions.CrystalReports.Engine

' The report classes that the cached report classes create; each loads its format from the
' embedded report file of the same name (Comanda.rpt, ComandaMaestra.rpt, PruebaImpresion.rpt).
Public Class Comanda
    Inherits ReportClass
End Class

Public Class ComandaMaestra
    Inherits ReportClass
End Class

Public Class PruebaImpresion
    Inherits ReportClass
End Class
