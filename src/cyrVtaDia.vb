''' <summary>
''' A report class that declares nothing; all its members come from ReportClass.
''' </summary>
Public Class cyrVtaDia
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass
End Class
