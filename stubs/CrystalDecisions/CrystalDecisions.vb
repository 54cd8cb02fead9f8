' Stand-in for Crystal Reports' engine (CrystalDecisions.CrystalReports.Engine and
' CrystalDecisions.Shared), which no package serves and which renders on Windows only. It keeps
' the members that RepPdv calls, and ExportToDisk writes a plain PDF through PDFsharp: the
' report's name, the printer, each parameter as "Name: value", then the rows of the data source
' and of each subreport under their column names.

Namespace CrystalDecisions.Shared

    Public Enum ExportFormatType
        PortableDocFormat
    End Enum

End Namespace

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class PrintOptions
        Public Property PrinterName As String = ""
    End Class

    Public Class ReportDocument

        Private ReadOnly nombre As String
        Private datos As DataTable
        Private ReadOnly parametros As New List(Of KeyValuePair(Of String, Object))
        Private ReadOnly subreportes As New List(Of ReportDocument)

        Public ReadOnly Property PrintOptions As New PrintOptions

        Public Sub New()
            nombre = Me.GetType().Name
        End Sub

        Private Sub New(nombreSubreporte As String)
            nombre = nombreSubreporte
        End Sub

        Public Sub SetDataSource(tabla As DataTable)
            datos = tabla
        End Sub

        Public Sub SetParameterValue(nombreParametro As String, valor As Object)
            parametros.RemoveAll(Function(p) p.Key = nombreParametro)
            parametros.Add(New KeyValuePair(Of String, Object)(nombreParametro, valor))
        End Sub

        Public ReadOnly Property Subreports(nombreSubreporte As String) As ReportDocument
            Get
                Dim sub1 = subreportes.Find(Function(s) s.nombre = nombreSubreporte)
                If sub1 Is Nothing Then
                    sub1 = New ReportDocument(nombreSubreporte)
                    subreportes.Add(sub1)
                End If
                Return sub1
            End Get
        End Property

        ''' <summary>
        ''' The format argument is ignored, and the output is always a PDF listing the name, the
        ''' printer, the parameters and the rows. Crystal Reports instead renders the report's
        ''' designed layout in the format asked for.
        ''' </summary>
        Public Sub ExportToDisk(formato As CrystalDecisions.Shared.ExportFormatType, ruta As String)
            Dim lineas As New List(Of String) From {nombre, "PrinterName: " & PrintOptions.PrinterName}
            For Each p In parametros
                lineas.Add(p.Key & ": " & Texto(p.Value))
            Next
            AgregarFilas(lineas)
            For Each s In subreportes
                lineas.Add("")
                lineas.Add(s.nombre)
                s.AgregarFilas(lineas)
            Next
            Escribir(lineas, ruta)
        End Sub

        Private Sub AgregarFilas(lineas As List(Of String))
            If datos Is Nothing Then Return
            lineas.Add(String.Join("  ", datos.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
            For Each fila As DataRow In datos.Rows
                lineas.Add(String.Join("  ", fila.ItemArray.Select(AddressOf Texto)))
            Next
        End Sub

        Private Shared Function Texto(valor As Object) As String
            If TypeOf valor Is Decimal OrElse TypeOf valor Is Double OrElse TypeOf valor Is Single Then
                Return CDec(valor).ToString("0.00", CultureInfo.InvariantCulture)
            End If
            Return Convert.ToString(valor, CultureInfo.InvariantCulture).Trim()
        End Function

        Private Shared Sub Escribir(lineas As List(Of String), ruta As String)
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New FuenteDejaVu
            Dim fuente As New XFont("DejaVu Sans", 8)
            Dim documento As New PdfDocument
            Dim grafico As XGraphics = Nothing
            Dim y As Double = Double.MaxValue
            For Each linea In lineas
                ' A row wider than the page goes on over as many lines as it needs.
                Do
                    If y > 800 Then
                        grafico?.Dispose()
                        grafico = XGraphics.FromPdfPage(documento.AddPage())
                        y = 40
                    End If
                    Dim corte = linea.Length
                    While corte > 1 AndAlso grafico.MeasureString(linea.Substring(0, corte), fuente).Width > 515
                        corte = linea.LastIndexOf("  ", corte - 1, StringComparison.Ordinal)
                        If corte <= 0 Then corte = linea.Length : Exit While
                    End While
                    grafico.DrawString(linea.Substring(0, corte), fuente, XBrushes.Black, 40, y)
                    y += 11
                    linea = linea.Substring(corte).TrimStart()
                Loop While linea <> ""
            Next
            grafico.Dispose()
            documento.Save(ruta)
        End Sub

    End Class

    Public Class ReportClass
        Inherits ReportDocument
    End Class

    ''' <summary>DejaVu Sans from Debian's fonts-dejavu-core, for every face the PDF asks for.</summary>
    Friend Class FuenteDejaVu
        Implements IFontResolver

        Public Function ResolveTypeface(familia As String, negrita As Boolean, cursiva As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo("DejaVuSans")
        End Function

        Public Function GetFont(cara As String) As Byte() Implements IFontResolver.GetFont
            Return File.ReadAllBytes("/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf")
        End Function

    End Class

End Namespace
