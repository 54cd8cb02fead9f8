''' <summary>The SQL Server stand-in of stubs/, loaded with src/BDPdv.sql and one day of data.</summary>
Public Class Servidor
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from the test binaries' folder. The relative stubs/, src/ and tests/ paths
    ''' below are resolved against this folder.
    ''' </summary>
    Public Shared ReadOnly Raiz As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    Public ReadOnly Instancia As String
    Private ReadOnly proceso As Process

    Public Sub New(datos As String)
        ' Binding port 0 lets the system pick a free port. The listener is stopped at once so that
        ' the server process can take that port.
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim puerto = CType(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        Dim inicio As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        For Each argumento In {"stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll", puerto.ToString(), "src/BDPdv.sql", datos}
            ' Only arguments containing a slash are files, joined onto Raiz: "src/BDPdv.sql"
            ' becomes Raiz/src/BDPdv.sql, while the port, say "5123", is passed as it is.
            inicio.ArgumentList.Add(If(argumento.Contains("/"), Path.Combine(Raiz, argumento), argumento))
        Next
        proceso = Process.Start(inicio)
        ' The server prints its single line only after loading every SQL file and starting to
        ' listen, so waiting for it keeps the first connection from being refused.
        proceso.StandardOutput.ReadLine()
        ' Host and port joined by a comma, the form the tests hand RepPdv as its server.
        Instancia = "127.0.0.1," & puerto
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server accepts connections in an endless loop, so it is killed rather than left to
        ' exit.
        proceso.Kill()
        proceso.Dispose()
    End Sub

End Class

''' <summary>
''' xUnit builds this server once for ReportesTests through IClassFixture, shares it among all of
''' that class's tests, and disposes it after the last one.
''' </summary>
Public Class DiaDeMuestra
    Inherits Servidor

    Public Sub New()
        MyBase.New("stubs/Muestra.sql")
    End Sub

End Class

''' <summary>
''' Runs RepPdv.exe as its users do, under xvfb-run with MONO_IOMAP=all, from /r, so that the PDF
''' lands in /r/SierraDocs/Pdv/Pdf/Reps, and reads the PDF's text.
''' </summary>
Public Class ReportesTests
    Implements IClassFixture(Of DiaDeMuestra)

    Private Const Reps = "/r/SierraDocs/Pdv/Pdf/Reps"
    Private ReadOnly muestra As DiaDeMuestra

    Public Sub New(muestra As DiaDeMuestra)
        Me.muestra = muestra
        ' Ejecutar lists and empties this folder before each run, so it has to exist first.
        Directory.CreateDirectory(Reps)
    End Sub

    ''' <summary>
    ''' The text of the PDF that the run exported ("" when none) and, when the program was still
    ''' waiting after limite seconds (a message box), the names of its windows.
    ''' </summary>
    Private Shared Function Ejecutar(limite As Integer, ParamArray argumentos As String()) As (Pdf As String, Ventanas As String)
        ' Emptying the folder first means any file found afterwards is this run's export.
        ' SingleOrDefault below throws if more than one file is there.
        For Each archivo In Directory.GetFiles(Reps)
            File.Delete(archivo)
        Next
        Dim inicio As New ProcessStartInfo("xvfb-run") With {.WorkingDirectory = "/r", .RedirectStandardOutput = True}
        inicio.Environment("MONO_IOMAP") = "all"
        ' mono runs in the background and is polled every half second, limite × 2 times (120
        ' checks for 60 s). If it ends, the script exits with no output. If it is still running,
        ' the X window tree is printed and the program is killed.
        Dim espera = "mono ""$@"" 2>/dev/null & p=$!; for i in $(seq " & limite * 2 & "); do sleep 0.5; kill -0 $p 2>/dev/null || exit 0; done; xwininfo -root -tree; kill $p"
        ' -a makes xvfb-run pick a free display. The second "sh" becomes $0, so "$@" is RepPdv.exe
        ' followed by the test's arguments.
        For Each argumento In {"-a", "sh", "-c", espera, "sh", Path.Combine(Servidor.Raiz, "src/bin/Debug/net48/RepPdv.exe")}.Concat(argumentos)
            inicio.ArgumentList.Add(argumento)
        Next
        Dim ventanas As String
        Using programa = Process.Start(inicio)
            ' Everything the script writes to standard output lands here, including the window
            ' tree when the time limit is reached.
            ventanas = programa.StandardOutput.ReadToEnd()
            programa.WaitForExit()
        End Using
        Dim pdf = Directory.GetFiles(Reps).SingleOrDefault()
        If pdf Is Nothing Then Return ("", ventanas)
        ' With "-" as the output, pdftotext writes the text to its standard output.
        Using pdftotext = Process.Start(New ProcessStartInfo("pdftotext", {pdf, "-"}) With {.RedirectStandardOutput = True})
            Return (pdftotext.StandardOutput.ReadToEnd(), ventanas)
        End Using
    End Function

    <Fact>
    Public Sub Reporte11_PlusPorCantidadConSuParteDelDia_ConSucursalEImpresoraDeLosArgumentos()
        ' The arguments are the report number, a company name, a printer and the server. The first
        ' asserts check that the name and the printer show up as the NombreEmpresa and PrinterName
        ' parameters.
        Dim texto = Ejecutar(60, "11", "Sucursal", "Impresora 2", muestra.Instancia).Pdf
        Assert.Contains("NombreEmpresa: Sucursal", texto)
        Assert.Contains("PrinterName: Impresora 2", texto)
        ' Each share is the amount over the day's 1225, times 100. For example, 600 / 1225 × 100 =
        ' 48.98 and 250 / 1225 × 100 = 20.41.
        Assert.Contains("Tarjeta: 9999 WEB", texto)
        ' Highest quantity first; aPor of the day's 1225; no voided, 'f', 88 or zero-quantity rows.
        Assert.Matches("aPor\s+10101 Tacos al pastor 6 600 48.98\s+20102 Cerveza 5 200 16.33\s+" &
                       "20101 Refresco 4 100 8.16\s+10102 Enchiladas 2 250 20.41\s*$", texto)
    End Sub

    <Fact>
    Public Sub Reporte16_CortesiasYDescuentosPorHora()
        Dim texto = Ejecutar(60, "16", "", "", muestra.Instancia).Pdf
        ' The trailing \s*$ allows nothing after the last row, so any extra row fails the match.
        Assert.Matches("aHor\s+94101 Cortesia 46.00 0.00 9999 1 01 13:06\s+94201 Descuento 30.00 0.00 9999 2 01 14:10\s*$", texto)
    End Sub

    <Fact>
    Public Sub Reporte17_SoloLineasCanceladasQueNoSonModificadoresNi889()
        Dim texto = Ejecutar(60, "17", "", "", muestra.Instancia).Pdf
        ' Exactly one line is expected in the output.
        Assert.Matches("aStaAbi\s+5 11 10101 Tacos al pastor 1.00 100.00 V 0 1\s*$", texto)
    End Sub

    <Fact>
    Public Sub Reporte27_VentasPorGrupoYPagosPorCodigo()
        Dim texto = Ejecutar(60, "27", "", "", muestra.Instancia).Pdf
        For Each parametro In {"Ctas: 3", "VtaTot: 1225.00", "c91: 440.00", "c92: 150.00", "c94: 76.00", "cProp: -40.00",
                               "Pagos: 626.00", "Efectivo: 1679.00", "Cambio: 60.00", "c94n: -76.00"}
            Assert.Contains(parametro, texto)
        Next
        ' 850 / 1225 × 100 = 69.39 and 300 / 1225 × 100 = 24.49, so the group shares are measured
        ' against VtaTot.
        Assert.Matches("aPor\s+1 Alimentos 8 850 69.39\s+2 Bebidas 9 300 24.49\s+Pagos", texto)
        ' aNet: 91101 imp+cam, 91102 imp+cam and dls net/tca, 912 imp-cam, other 91 0, 92 to 99 imp;
        ' 929 and other outlets' payments left out; tips last.
        Assert.Matches("Expr1\s+91101 Efectivo 1 320.00 0.00 300 20 0 9999 911\s+" &
                       "91102 Dolares 1 240.00 12.00 200 40 20 9999 911\s+" &
                       "91201 Efectivo caja 2 1 60.00 0.00 100 40 0 9999 912\s+" &
                       "91301 Vales 1 0.00 0.00 80 20 0 9999 913\s+" &
                       "92101 Tarjeta 1 150.00 0.00 150 20 0 9999 921\s+" &
                       "94101 Cortesia 1 46.00 0.00 46 20 0 9999 941\s+" &
                       "94201 Descuento 1 30.00 0.00 30 40 0 9999 942\s+" &
                       "Propinas 0 -40.00 0.00 0 0 0\s*$", texto)
    End Sub

    <Fact>
    Public Sub Reporte30_EstadisticaDeVentas()
        Dim texto = Ejecutar(60, "30", "", "", muestra.Instancia).Pdf
        ' Averages and ratios here use the 1150 of the two groups (850 + 300). Examples: 1150 / 3
        ' accounts = 383.33, 1150 / 8 people = 143.75, 88 / 1150 × 100 = 7.65, and 5 / 8 × 100 =
        ' 62.50.
        For Each parametro In {"Cortesias: -88.00", "Cuentas: 3", "Personas: 8", "Hombres: 5", "Mujeres: 3", "PromCta: 383.33",
                               "PromPer: 143.75", "Porc: 7.65", "PorHom: 62.50", "PorMuj: 37.50", "Abierto: 325.00"}
            Assert.Contains(parametro, texto)
        Next
        Assert.Matches("aPor\s+1 Alimentos 8 850 69.39\s+2 Bebidas 9 300 24.49\s*$", texto)
    End Sub

    <Fact>
    Public Sub DiaSinVentasNiPersonas_SinDivisionesEntreCero()
        ' A second server on its own port with a day that has no sales. It is killed when End
        ' Using is reached.
        Using dia As New Servidor("tests/DiaSinVentas.sql")
            Dim texto = Ejecutar(60, "27", "", "", dia.Instancia).Pdf
            Assert.Contains("VtaTot: 0.00", texto)
            Assert.Contains("Ctas: 0", texto)
            ' 91102 with no exchange rate: no dollars.
            Assert.Matches("91102 1 100.00 0.00 100 0 0 9999 911\s+Propinas 0 0.00 0.00 0 0 0\s*$", texto)

            texto = Ejecutar(60, "30", "", "", dia.Instancia).Pdf
            ' With zero accounts, people and sales, every ratio has to come out as 0.00 rather
            ' than a division error.
            For Each parametro In {"Cuentas: 0", "PromCta: 0.00", "PromPer: 0.00", "Porc: 0.00", "PorHom: 0.00", "PorMuj: 0.00"}
                Assert.Contains(parametro, texto)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SinSucursalNiImpresora_ValenLasDePdvPrm()
        ' Empty company and printer arguments make the program fall back on the values read from
        ' PdvPrm.
        Dim texto = Ejecutar(60, "16", "", "", muestra.Instancia).Pdf
        Assert.Contains("PrinterName: Caja Principal", texto)
        Assert.Contains("NombreEmpresa: Restaurante La Sierra", texto)
    End Sub

    <Fact>
    Public Sub ReporteDesconocido_CierraSinPdf()
        ' Report 12 is not handled: the run has to export no PDF and end on its own within the
        ' limit, leaving no window behind.
        Dim corrida = Ejecutar(60, "12", "", "", muestra.Instancia)
        Assert.Equal("", corrida.Pdf)
        Assert.Equal("", corrida.Ventanas)
    End Sub

    <Fact>
    Public Sub SinServidor_AvisaQueNoHayConexion()
        ' Nothing listens on port 1. The program is expected to still be showing a window whose
        ' name includes "No autorizado..." after 25 seconds, when the script prints the window
        ' tree and kills it.
        Dim corrida = Ejecutar(25, "27", "", "", "127.0.0.1,1")
        Assert.Equal("", corrida.Pdf)
        Assert.Contains("""No autorizado...""", corrida.Ventanas)
    End Sub

End Class
