' Builds one printed report from command-line arguments. Load reads the report number, branch
' name, printer and SQL Server instance, checks that the BDPdv database can be reached, loads the
' PdvPrm parameter row, and then runs the Rep_ routine chosen by the number before closing the
' form. Each Rep_ routine puts a query into strCdx (report 27 also into strPag) and calls Leer_Cdx
' or Leer_Pag to fill a DataSet and keep its default view in a field. It can then enrich the rows
' through Cargar_Grid and scalar sums, leaving its results in module-level values such as
' modDataView, modRep and the mdec totals. Generar_Reporte then picks a Crystal Reports class by
' modRep, binds the view as a table, sets parameters and exports a PDF under strPathReps. Fields
' act as working state shared between methods, so call order matters: totals must exist before
' rows get percentages, and callers open the connections that helper methods query on.
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Public Class frmRep_MenuPrincipal

    ''' <summary>
    ''' Five separate connections, each closed and disposed by the method that opened it. cnnBDSum
    ''' and cnnBDPlu stay open for a whole Cargar_Grid loop so Calcular_Totales and Leer_Plu can
    ''' query without reopening. Every opener assigns ConnectionString from modstrcnnBDPdv just
    ''' before Open.
    ''' </summary>
    Dim cnnBDPdv As New SqlConnection
    Dim cnnBDSum As New SqlConnection
    Dim cnnBDPlu As New SqlConnection
    Dim cnnBDCdx As New SqlConnection
    Dim cnnBDPag As New SqlConnection

    Dim dapPdv As New SqlDataAdapter
    Dim cmdPdv As New SqlCommand
    Dim darPdv As SqlDataReader
    Dim dasPdv As New DataSet
    Dim strPdv As String

    ''' <summary>
    ''' Leer_Cdx runs strCdx and leaves the filled DataSet in dasCdx and its default view in davCdx,
    ''' which the Rep_ routines, Cargar_Grid and Generar_Reporte read afterwards.
    ''' </summary>
    Dim dapCdx As New SqlDataAdapter
    Dim cmdCdx As New SqlCommand
    Dim darCdx As SqlDataReader
    Dim dasCdx As New DataSet
    Dim davCdx As New DataView
    Dim datCdx As New DataTable
    Dim strCdx As String

    ''' <summary>
    ''' Filled by Leer_Pag from strPag; only Rep_27 uses this set, for its payment subreport.
    ''' </summary>
    Dim dapPag As New SqlDataAdapter
    Dim cmdPag As New SqlCommand
    Dim darPag As SqlDataReader
    Dim dasPag As New DataSet
    Dim davPag As New DataView
    Dim datPag As New DataTable
    Dim strPag As String

    ''' <summary>
    ''' Used by Leer_Plu once per grouped row to look up a description for strCve.
    ''' </summary>
    Dim dapPlu As New SqlDataAdapter
    Dim cmdPlu As New SqlCommand
    Dim darPlu As SqlDataReader
    Dim dasPlu As New DataSet
    Dim davPlu As New DataView
    Dim datPlu As New DataTable
    Dim strPlu As String

    ''' <summary>
    ''' cmdSum is rebuilt for each scalar query against cnnBDSum, with strSum holding that query's
    ''' text.
    ''' </summary>
    Dim cmdSum As New SqlCommand
    Dim strSum As String

    ''' <summary>
    ''' dr1 holds the row being processed by whichever loop is running; it is shared by all methods
    ''' rather than local to one.
    ''' </summary>
    Dim dr1 As DataRow
    Dim dr2 As DataRow
    Dim dr3 As DataRow

    ''' <summary>
    ''' strRep is the first command-line argument padded to two digits, so "7" becomes "07"; Load
    ''' dispatches on it.
    ''' </summary>
    Dim strRep As String
    Dim strPluX, strCve, strDes, strPF As String
    Dim strSvrPos, strVersionSvr, strTabPagGrl As String
    Dim strLicSie As String
    Dim strNomSuc As String
    Dim decImp, decCam As Decimal
    Dim decTca, decDls, decNet As Decimal
    ''' <summary>
    ''' intI is the index of every row loop (For Me.intI). intTip chooses the filter in
    ''' Calcular_Pagos: 0 limits sums to cashier mCaj, 1 takes all accounts.
    ''' </summary>
    Dim intI, intCla, intSup, intTip As Integer
    Dim intRep As Integer
    ''' <summary>
    ''' decTotVta is set by Calcular_Totales and read by Cargar_Grid and Rep_27, while Rep_30 reuses
    ''' it as a per-row scratch value. decTot likewise serves as a row subtotal in Cargar_Grid and
    ''' as a grand total in Rep_30.
    ''' </summary>
    Dim decTot, decTotVta, decTotCan, decNeto, decVtaNet, decTotPag As Decimal
    Dim bolExiste As Boolean

    Dim strRepPos As String
    Dim strReporte As String
    ''' <summary>
    ''' Root folder for exported PDFs; Generar_Reporte appends "Reps\" and the report's file name.
    ''' </summary>
    Dim strPathReps As String
    Dim strSuc As String
    Dim strImpSvr As String

    ''' <summary>
    ''' Receives modDataView.ToTable, and for report 27 also the payment view, just before each is
    ''' bound to a report.
    ''' </summary>
    Dim datTabla As New DataTable

    ''' <summary>
    ''' Validates arguments and the database connection, loads parameters, applies the fixed
    ''' identity values, then runs one report. Every early exit shows a message and closes the form.
    ''' </summary>
    Private Sub frmRep_MenuPrincipal_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' When the variable reads "AMD64" the 32-bit Program Files location is taken, otherwise
        ' the plain one.
        strPF = Environment.GetEnvironmentVariable("processor_architecture")

        If strPF = "AMD64" Then
            strPF = Environment.GetEnvironmentVariable("programfiles(x86)")
        Else
            strPF = Environment.GetEnvironmentVariable("programfiles")
        End If

        ' Takes the drive letter and colon from the current directory: with "C:\App" as current
        ' directory the root is "C:\SierraDocs\Pdv\Pdf\".
        strPathReps = Mid(CurDir, 1, 2) & "\SierraDocs\Pdv\Pdf\"

        strNomSuc = ""
        ' Leer_Instancia's own Close and Exit Sub do not stop Load. The two checks below are what
        ' halt the run when the report number or SQL instance is missing.
        Leer_Instancia()

        If strRep = "" Then
            Beep()
            MessageBox.Show("Debe ingresar un número de reporte", "No autorizado...", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Me.Close()
            Exit Sub
        End If

        If modSvrSql = "" Then
            Beep()
            MessageBox.Show("Debe ingresar la instancia de Sql", "No autorizado...", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Me.Close()
            Exit Sub
        End If

        modstrBDPdv = "BDPdv"

        ' Server from the fourth argument, password from modPswSql, catalog BDPdv. With pooling
        ' off, each Open creates a new physical connection instead of taking one from a pool.
        modstrcnnBDPdv = "Data Source=" & modSvrSql & ";User ID=sa;Password=" & modPswSql & ";Initial Catalog=" & modstrBDPdv & ";POOLING=" & "FALSE"

        ' An empty result means the open succeeded; any other text is the exception message and
        ' stops the run.
        If PruebaConexion_BDPdv <> "" Then
            Beep()
            MessageBox.Show("No hay conexión a Base de Datos: " & " " & vbCr & _
                            "   " & "Servidor" & "  " & modSvrSql & vbCr & _
                            "   " & "Base de Datos" & "  " & modstrBDPdv, "No autorizado...", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Me.Close()
            Exit Sub
        End If

        ' Leer_Prm writes mNomEmp and mImpSvr from PdvPrm, so it must run before the overrides
        ' below. A non-empty branch name or printer from the command line then replaces those
        ' values.
        Leer_Prm()

        If Not strNomSuc = "" Then
            mNomEmp = strNomSuc
        End If

        If Not strImpSvr = "" Then
            mImpSvr = strImpSvr
        End If

        ' These fixed values feed every report's Tarjeta and Terminal parameters, giving "9999
        ' WEB" and "t99  L0". mEmp also filters the payment query in Rep_27.
        mEmp = "9999"
        mNomEmpL = "WEB"
        mPos = "99"
        mLoc = "0"

        ' Only these five numbers produce a report; any other value falls through to Close without
        ' output.
        Select Case strRep

            Case "11"
                Rep_11()
            Case "16"
                Rep_16()
            Case "17"
                Rep_17()
            Case "27"
                Rep_27()
            Case "30"
                Rep_30()

        End Select

        Me.Close()

    End Sub

    ''' <summary>
    ''' Report 11: quantities and amounts per five-character PLU prefix, with descriptions and
    ''' percentages, ordered by quantity.
    ''' </summary>
    Private Sub Rep_11()

        modRep = 11
        mtipRep = 6

        ' The first-two-characters test compares strings, so "12345" is kept while "88123" and
        ' "90123" are both dropped. Voided 'V' and Fwd 'f' lines are excluded, and aDes and aPor
        ' start as placeholders.
        strCdx = "SELECT SUBSTRING(PdvCdx.PdvCdx_Plu, 1, 5) AS aCve, " & _
                    "'-' AS aDes, SUM(PdvCdx.PdvCdx_Can) AS aCan, SUM(PdvCdx.PdvCdx_Sub) AS aSub, " & _
                    "0.00 AS aPor " & _
                    "FROM   PdvCdx INNER JOIN PdvPlu ON PdvCdx.PdvCdx_Plu = PdvPlu.PdvPlu_Cve " & _
                    "WHERE  " & _
                    "(NOT (SUBSTRING(PdvCdx.PdvCdx_Plu, 1, 2) >= '88'))  " & _
                    "AND (NOT (PdvCdx.PdvCdx_Vod = 'V')) " & _
                    "AND (NOT (PdvCdx.PdvCdx_Fwd = 'f')) " & _
                    "GROUP BY SUBSTRING(PdvCdx.PdvCdx_Plu, 1, 5) "

        Leer_Cdx()
        Cargar_Grid()

        ' Sort and filter are applied only after Cargar_Grid, because its loop pairs view index i
        ' with table row i, which holds only while the view is unsorted and unfiltered.
        davCdx.Sort = "aCan DESC"
        davCdx.RowFilter = "aCan > 0"
        modDataView = davCdx

        Generar_Reporte()

    End Sub

    ''' <summary>
    ''' Report 16: the vwPag rows whose PLU starts with "94", in aHor order, bound to the report
    ''' without enrichment.
    ''' </summary>
    Private Sub Rep_16()

        modRep = 9

        ' The closing quote of the literal ends it, so the missing space before ORDER BY still
        ' yields valid SQL: "= '94'ORDER BY aHor".
        strCdx = "SELECT * FROM vwPag WHERE SUBSTRING(aPlu,1,2) = " & PreparaStr("94") & "ORDER BY aHor"

        Leer_Cdx()

        modDataView = davCdx

        Generar_Reporte()

    End Sub

    ''' <summary>
    ''' Report 17: two views, with modRep ending at 10 because the second assignment replaces 22
    ''' before Generar_Reporte reads it.
    ''' </summary>
    Private Sub Rep_17()

        modRep = 22
        strCdx = "SELECT * FROM vwMca  ORDER BY aCve"
        Leer_Cdx()
        ' Leer_Cdx builds a new DataSet and view on each call, so the view kept here survives
        ' the second query.
        modDataViewCan = davCdx
        modRep = 10

        ' Main data: voided lines with aMod '0' whose PLU does not start with "889", ordered by
        ' aCve.
        strCdx = "SELECT * FROM vwCdx WHERE aVod = " & PreparaStr("V") & " AND aMod = " & PreparaStr("0") & " AND NOT SUBSTRING(aPlu, 1, 3) = " & PreparaStr("889") & " ORDER BY aCve"

        Leer_Cdx()

        modDataView = davCdx

        Generar_Reporte()

    End Sub

    ''' <summary>
    ''' Report 27: sales per first PLU character, a payment subreport with net and converted
    ''' amounts, and the day's payment totals as parameters.
    ''' </summary>
    Private Sub Rep_27()

        modRep = 15

        ' Same grouping as Rep_30, but by the first PLU character only, so all PLUs starting with
        ' "3" fall into group "3".
        strCdx = "SELECT SUBSTRING(PdvCdx.PdvCdx_Plu, 1, 1) AS aCve, " & _
                   "'-' AS aDes, SUM(PdvCdx.PdvCdx_Can) AS aCan, SUM(PdvCdx.PdvCdx_Sub) AS aSub, " & _
                   "0.00 AS aPor " & _
                   "FROM  PdvCdx INNER JOIN PdvPlu ON PdvCdx.PdvCdx_Plu = PdvPlu.PdvPlu_Cve " & _
                   "WHERE " & _
                   " (NOT (SUBSTRING(PdvCdx.PdvCdx_Plu, 1, 2) >= '88'))  " & _
                   "AND (NOT (PdvCdx.PdvCdx_Vod = 'V')) " & _
                   "AND (NOT (PdvCdx.PdvCdx_Fwd = 'f')) " & _
                   "GROUP BY SUBSTRING(PdvCdx.PdvCdx_Plu, 1, 1) " & _
                   "ORDER BY aCve"

        Leer_Cdx()
        Cargar_Grid()

        davCdx.RowFilter = "aCan > 0"
        ' Calcular_Totales, run by Cargar_Grid, leaves the day's total in decTotVta.
        mdecVtaTot = decTotVta

        ' Groups payments by code for the "Pagos" subreport. aNet and aDls are 0.00 placeholders
        ' that the loop below fills in, and aOrd an empty one for the tips line. The aAbr
        ' condition uses mEmp, so Load must set mEmp before Rep_27 runs.
        strPag = "SELECT TOP (100) PERCENT " & _
                  "vwPag.aPlu, " & _
                  "vwPag.aNomL, COUNT(vwPag.aPlu) AS aCan, " & _
                  "0.00 AS aNet, " & _
                  "0.00 AS aDls, " & _
                  "'' AS aOrd, " & _
                  "SUM(vwPag.aImp) AS aImp, " & _
                  "SUM(vwCta.aCam) AS aCam, " & _
                  "SUM(vwPag.aTca) AS aTca, " & _
                  "vwPag.aAbr, " & _
                  "SUBSTRING(vwPag.aPlu, 1, 3) AS Expr1 " & _
                  "FROM  vwPag INNER JOIN vwCta ON vwPag.aPtr = vwCta.aCon " & _
                  "GROUP BY vwPag.aPlu, vwPag.aNomL, vwPag.aAbr, SUBSTRING(vwPag.aPlu, 1, 3) " & _
                  "HAVING " & _
                  "(NOT (SUM(vwPag.aImp) = '0')) " & _
                  "AND (vwPag.aAbr = " & PreparaStr(mEmp) & ") " & _
                  "AND (NOT (SUBSTRING(vwPag.aPlu, 1, 3) = " & PreparaStr("929") & ")) " & _
                  "ORDER BY vwPag.aPlu"

        Leer_Pag()

        ' Fills aNet and aDls for each payment row from its code. The table is indexed by the
        ' view's position, which matches while davPag is unsorted and unfiltered.
        For Me.intI = 0 To davPag.Count - 1

            ' Reset per row so that a code matching none of the branches below gets zero instead
            ' of the previous row's values.
            decNet = Nothing
            decDls = Nothing

            Try
                dr1 = dasPag.Tables("tabPag").Rows(intI)
            Catch ex As Exception
            End Try

            ' Each read falls back on its own; a row whose aPlu cannot be read is treated as empty
            ' and gets aNet and aDls of zero.
            Try
                strPluX = dr1("aPlu")
            Catch ex As Exception
                strPluX = ""
            End Try

            Try
                decImp = dr1("aImp")
            Catch ex As Exception
                decImp = Nothing
            End Try

            Try
                decCam = dr1("aCam")
            Catch ex As Exception
                decCam = Nothing
            End Try

            Try
                decTca = dr1("aTca")
            Catch ex As Exception
                decTca = Nothing
            End Try

            If Not strPluX = "" Then

                decDls = Nothing
                ' "91101" nets amount plus aCam. "91102" does the same and divides by aTca: imp
                ' 500, cam 20, tca 20 gives net 520 and dls 26. A zero aTca makes the decimal
                ' division throw, so dls stays 0.
                Select Case strPluX
                    Case "91101"
                        decNet = decImp + decCam
                    Case "91102"
                        decNet = decImp + decCam
                        Try
                            decDls = decNet / decTca
                        Catch ex As Exception
                            decDls = Nothing
                        End Try
                End Select

                ' Codes with prefix "912" subtract aCam: imp 300, cam 10 gives 290. None of the
                ' three Select blocks overlap, so a code like "913xx" matches none and keeps net
                ' 0.
                Select Case Mid(strPluX, 1, 3)
                    Case "912"
                        decNet = decImp - decCam
                End Select

                ' Prefixes "92" through "99" take aImp unchanged as the net amount.
                Select Case Mid(strPluX, 1, 2)
                    Case "92", "93", "94", "95", "96", "97", "98", "99"
                        decNet = decImp
                End Select

            Else

                decNet = Nothing
                decDls = Nothing

            End If

            dr1("aNet") = decNet
            dr1("aDls") = decDls

        Next


        ' With intTip 1, Calcular_Pagos sums over every account with aStaAbi '1' rather than one
        ' cashier's.
        intTip = 1

        Calcular_Pagos()

        ' The tips row is added only when the payment total is positive. AddNew followed by
        ' EndEdit commits it to tabPag, so ToTable in Generar_Reporte includes it. aNet carries
        ' mdecPro, already negated by Calcular_Pagos; an error here is swallowed and the subreport
        ' goes out without the row.
        If mdecPagos > 0 Then

            Try
                Dim drwX As DataRowView
                drwX = davPag.AddNew

                drwX.BeginEdit()

                drwX("aPlu") = ""
                drwX("aNoml") = "   Propinas"
                drwX("aCan") = 0
                drwX("aNet") = mdecPro
                drwX("aDls") = 0
                drwX("aOrd") = mCaj
                drwX("aImp") = 0
                drwX("aCam") = 0
                drwX("aTca") = 0

                drwX.EndEdit()

            Catch ex As Exception

            End Try

        End If

        ' Generar_Reporte case 15 binds modDataView as the main data and modDataViewPag to the
        ' "Pagos" subreport.
        modDataViewPag = davPag
        modDataView = davCdx

        Generar_Reporte()

    End Sub

    ''' <summary>
    ''' Report 30: sales per first PLU character plus statistics on courtesies, accounts, persons by
    ''' gender, averages and still-open sales.
    ''' </summary>
    Private Sub Rep_30()

        modRep = 18

        strCdx = "SELECT SUBSTRING(PdvCdx.PdvCdx_Plu, 1, 1) AS aCve, " & _
                   "'-' AS aDes, SUM(PdvCdx.PdvCdx_Can) AS aCan, SUM(PdvCdx.PdvCdx_Sub) AS aSub, " & _
                   "0.00 AS aPor " & _
                   "FROM   PdvCdx INNER JOIN PdvPlu ON PdvCdx.PdvCdx_Plu = PdvPlu.PdvPlu_Cve " & _
                   "WHERE " & _
                   " (NOT (SUBSTRING(PdvCdx.PdvCdx_Plu, 1, 2) >= '88'))  " & _
                   "AND (NOT (PdvCdx.PdvCdx_Vod = 'V')) " & _
                   "AND (NOT (PdvCdx.PdvCdx_Fwd = 'f')) " & _
                   "GROUP BY SUBSTRING(PdvCdx.PdvCdx_Plu, 1, 1) " & _
                   "ORDER BY aCve"

        Leer_Cdx()
        Cargar_Grid()

        ' Cargar_Grid closed and disposed cnnBDSum, so it is reconfigured and reopened here. It
        ' stays open through Contar_Ctas and the scalar queries below.
        cnnBDSum.ConnectionString = modstrcnnBDPdv
        cnnBDSum.Open()

        ' decTot becomes the sum of aSub over the grouped rows, overwriting decTotVta from
        ' Calcular_Totales as a scratch value: rows of 1000, 1500 and 500 give 3000.
        decTot = Nothing
        For Me.intI = 0 To davCdx.Count - 1
            Try
                dr1 = dasCdx.Tables("tabCdx").Rows(intI)
                Try
                    decTotVta = dr1("aSub")
                Catch ex As Exception
                    decTotVta = Nothing
                End Try
                decTot += decTotVta
            Catch ex As Exception
            End Try
        Next

        strSum = "SELECT SUM(a94) FROM vwCta "
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mdec94 = cmdSum.ExecuteScalar
        Catch ex As Exception
            mdec94 = Nothing
        End Try
        ' The percentage uses the positive a94 sum before it is negated: 150 against 3000 gives 5.
        ' Afterwards mdec94 becomes -150, which is what "Cortesias" receives.
        If decTot = 0 Then
            mPorCor = Nothing
        Else
            mPorCor = (mdec94 / decTot) * 100
        End If

        mdec94 = -1 * mdec94

        ' Runs on cnnBDSum, which is open here, and sets mCtas for the per-account average.
        Contar_Ctas()

        strSum = "SELECT SUM(aPer) AS aCan FROM vwCta WHERE aStaEsEfe = " & PreparaStr("0")
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mPers = cmdSum.ExecuteScalar
        Catch ex As Exception
            mPers = 0
        End Try

        strSum = "SELECT SUM(aHom) AS aCan FROM vwCta WHERE aStaEsEfe = " & PreparaStr("0")
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mHom = cmdSum.ExecuteScalar
        Catch ex As Exception
            mHom = 0
        End Try

        strSum = "SELECT SUM(aMuj) AS aCan FROM vwCta WHERE aStaEsEfe = " & PreparaStr("0")
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mMuj = cmdSum.ExecuteScalar
        Catch ex As Exception
            mMuj = 0
        End Try

        ' With 40 persons and 25 men, mPorHom is 62.5. A zero person count leaves both percentages
        ' at Nothing, so no division runs.
        If mPers = 0 Then
            mPorHom = Nothing
            mPorMuj = Nothing
        Else
            mPorHom = (mHom / mPers) * 100
            mPorMuj = (mMuj / mPers) * 100
        End If

        ' With a total of 3000, 12 accounts give an account average of 250 and 40 persons give a
        ' per-person average of 75. Zero counts leave the averages at Nothing.
        If mCtas = 0 Then
            mPromCta = Nothing
        Else
            mPromCta = decTot / mCtas
        End If

        If mPers = 0 Then
            mPromPer = Nothing
        Else
            mPromPer = decTot / mPers
        End If

        ' Sum of non-voided vwCdx amounts with aStaAbi '0', sent to the report as "Abierto".
        strSum = "SELECT SUM(aSub) FROM vwCdx WHERE aStaAbi = " & PreparaStr("0") & " AND NOT aVod = " & PreparaStr("V")
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mdecTotAbi = cmdSum.ExecuteScalar
        Catch ex As Exception
            mdecTotAbi = Nothing
        End Try

        cnnBDSum.Close()
        cnnBDSum.Dispose()

        modDataView = davCdx
        Generar_Reporte()

    End Sub

    ''' <summary>
    ''' Counts the day's accounts into mCtas for Rep_27 and Rep_30. Expects cnnBDSum to be open
    ''' already; the callers open it.
    ''' </summary>
    Private Sub Contar_Ctas()

        strSum = "SELECT COUNT(aCta) AS aCan FROM vwCta WHERE aStaEsEfe = " & PreparaStr("0")
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mCtas = cmdSum.ExecuteScalar
        Catch ex As Exception
            mCtas = 0
        End Try

    End Sub

    ''' <summary>
    ''' Looks up the PdvSuc row keyed by strSuc and puts its second column, trimmed, into strNomSuc.
    ''' It clears the name first, so a missing row leaves it empty. It opens and closes its own
    ''' cnnBDPdv and shows any error in a message box.
    ''' </summary>
    Private Sub Leer_Suc()

        Try

            strNomSuc = ""

            cnnBDPdv.ConnectionString = modstrcnnBDPdv
            cnnBDPdv.Open()

            strPdv = "SELECT * FROM PdvSuc " & _
                     "WHERE PdvSuc_Cve = " & PreparaStr(strSuc)
            cmdPdv = New SqlCommand(strPdv, cnnBDPdv)
            dapPdv.SelectCommand = New SqlCommand(strPdv, cnnBDPdv)
            darPdv = cmdPdv.ExecuteReader

            If darPdv.HasRows Then
                If darPdv.Read = True Then
                    Try
                        strNomSuc = darPdv.GetString(1).Trim
                    Catch ex As Exception
                        strNomSuc = ""
                    End Try
                End If

            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)

        Finally

            cmdPdv.Dispose()
            dapPdv.Dispose()
            darPdv.Close()

            cnnBDPdv.Close()
            cnnBDPdv.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Runs one scalar SUM per payment column on a single connection opened here. intTip chooses
    ''' between one cashier (0) and all accounts (1), and each query falls back to Nothing
    ''' independently of the others.
    ''' </summary>
    Private Sub Calcular_Pagos()

        cnnBDSum.ConnectionString = modstrcnnBDPdv
        cnnBDSum.Open()

        Select Case intTip
            Case 0
                strSum = "SELECT SUM(aEfeNet) FROM vwCta WHERE aStaAbi = " & PreparaStr("1") & " AND aCaj = " & PreparaStr(mCaj)
            Case 1
                strSum = "SELECT SUM(aEfeNet) FROM vwCta WHERE aStaAbi = " & PreparaStr("1")
        End Select
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mdec91 = cmdSum.ExecuteScalar
        Catch ex As Exception
            mdec91 = Nothing
        End Try

        Select Case intTip
            Case 0
                strSum = "SELECT SUM(a92) FROM vwCta WHERE aStaAbi = " & PreparaStr("1") & " AND aCaj = " & PreparaStr(mCaj)
            Case 1
                strSum = "SELECT SUM(a92) FROM vwCta WHERE aStaAbi = " & PreparaStr("1")
        End Select
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mdec92 = cmdSum.ExecuteScalar
        Catch ex As Exception
            mdec92 = Nothing
        End Try

        Select Case intTip
            Case 0
                strSum = "SELECT SUM(a93) FROM vwCta WHERE aStaAbi = " & PreparaStr("1") & " AND aCaj = " & PreparaStr(mCaj)
            Case 1
                strSum = "SELECT SUM(a93) FROM vwCta WHERE aStaAbi = " & PreparaStr("1")
        End Select
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mdec93 = cmdSum.ExecuteScalar
        Catch ex As Exception
            mdec93 = Nothing
        End Try

        Select Case intTip
            Case 0
                strSum = "SELECT SUM(a94) FROM vwCta WHERE aStaAbi = " & PreparaStr("1") & " AND aCaj = " & PreparaStr(mCaj)
            Case 1
                strSum = "SELECT SUM(a94) FROM vwCta WHERE aStaAbi = " & PreparaStr("1")
        End Select
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mdec94 = cmdSum.ExecuteScalar
        Catch ex As Exception
            mdec94 = Nothing
        End Try

        Select Case intTip
            Case 0
                strSum = "SELECT SUM(a95) FROM vwCta WHERE aStaAbi = " & PreparaStr("1") & " AND aCaj = " & PreparaStr(mCaj)
            Case 1
                strSum = "SELECT SUM(a95) FROM vwCta WHERE aStaAbi = " & PreparaStr("1")
        End Select
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mdec95 = cmdSum.ExecuteScalar
        Catch ex As Exception
            mdec95 = Nothing
        End Try

        Select Case intTip
            Case 0
                strSum = "SELECT SUM(a96) FROM vwCta WHERE aStaAbi = " & PreparaStr("1") & " AND aCaj = " & PreparaStr(mCaj)
            Case 1
                strSum = "SELECT SUM(a96) FROM vwCta WHERE aStaAbi = " & PreparaStr("1")
        End Select
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mdec96 = cmdSum.ExecuteScalar
        Catch ex As Exception
            mdec96 = Nothing
        End Try

        Select Case intTip
            Case 0
                strSum = "SELECT SUM(a97) FROM vwCta WHERE aStaAbi = " & PreparaStr("1") & " AND aCaj = " & PreparaStr(mCaj)
            Case 1
                strSum = "SELECT SUM(a97) FROM vwCta WHERE aStaAbi = " & PreparaStr("1")
        End Select
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mdec97 = cmdSum.ExecuteScalar
        Catch ex As Exception
            mdec97 = Nothing
        End Try

        Select Case intTip
            Case 0
                strSum = "SELECT SUM(a98) FROM vwCta WHERE aStaAbi = " & PreparaStr("1") & " AND aCaj = " & PreparaStr(mCaj)
            Case 1
                strSum = "SELECT SUM(a98) FROM vwCta WHERE aStaAbi = " & PreparaStr("1")
        End Select
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mdec98 = cmdSum.ExecuteScalar
        Catch ex As Exception
            mdec98 = Nothing
        End Try

        Select Case intTip
            Case 0
                strSum = "SELECT SUM(a99) FROM vwCta WHERE aStaAbi = " & PreparaStr("1") & " AND aCaj = " & PreparaStr(mCaj)
            Case 1
                strSum = "SELECT SUM(a99) FROM vwCta WHERE aStaAbi = " & PreparaStr("1")
        End Select
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mdec99 = cmdSum.ExecuteScalar
        Catch ex As Exception
            mdec99 = Nothing
        End Try

        Select Case intTip
            Case 0
                strSum = "SELECT SUM(aPro) FROM vwCta WHERE aStaAbi = " & PreparaStr("1") & " AND aCaj = " & PreparaStr(mCaj)
            Case 1
                strSum = "SELECT SUM(aPro) FROM vwCta WHERE aStaAbi = " & PreparaStr("1")
        End Select
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mdecPro = cmdSum.ExecuteScalar
        Catch ex As Exception
            mdecPro = Nothing
        End Try
        ' aPro is negated: a tips sum of 50 becomes -50.
        mdecPro = -1 * mdecPro

        ' With 91 at 1000, 92 at 200, the other columns at zero and tips of 50, the total is 1000
        ' + 200 - 50 = 1150.
        mdecPagos = mdec91 + mdec92 + mdec93 + mdec94 + mdec95 + mdec96 + mdec97 + mdec98 + mdec99 + mdecPro

        ' mdecEfeCob sums aImp of vwPag rows with code prefix "91"; the per-cashier variant
        ' filters on aOrd, not aCaj.
        Select Case intTip
            Case 0
                strSum = "SELECT SUM(aImp) FROM vwPag WHERE SUBSTRING(aPlu,1,2) = " & PreparaStr("91") & " AND aOrd = " & PreparaStr(mCaj)
            Case 1
                strSum = "SELECT SUM(aImp) FROM vwPag WHERE SUBSTRING(aPlu,1,2) = " & PreparaStr("91")
        End Select
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mdecEfeCob = cmdSum.ExecuteScalar
        Catch ex As Exception
            mdecEfeCob = Nothing
        End Try

        Select Case intTip
            Case 0
                strSum = "SELECT SUM(aCam) FROM vwCta WHERE aStaAbi = " & PreparaStr("1") & " AND aCaj = " & PreparaStr(mCaj)
            Case 1
                strSum = "SELECT SUM(aCam) FROM vwCta WHERE aStaAbi = " & PreparaStr("1")
        End Select

        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            mdecCam = cmdSum.ExecuteScalar
        Catch ex As Exception
            mdecCam = Nothing
        End Try

        ' Rep_27 also reports the number of accounts.
        Contar_Ctas()

        cnnBDSum.Close()
        cnnBDSum.Dispose()

    End Sub

    ''' <summary>
    ''' Fills aPor and aDes for every row of the grouped query. It does nothing on an empty view,
    ''' and it opens cnnBDSum for Calcular_Totales and cnnBDPlu for Leer_Plu.
    ''' </summary>
    Private Sub Cargar_Grid()

        If davCdx.Count > 0 Then

            cnnBDSum.ConnectionString = modstrcnnBDPdv
            cnnBDSum.Open()

            cnnBDPlu.ConnectionString = modstrcnnBDPdv
            cnnBDPlu.Open()

            ' Must run before the loop so decTotVta holds the denominator; it queries on cnnBDSum,
            ' opened just above.
            Calcular_Totales()

            For Me.intI = 0 To davCdx.Count - 1

                Try

                    dr1 = dasCdx.Tables("tabCdx").Rows(intI)

                    Try
                        strCve = dr1("aCve").Trim
                    Catch ex As Exception
                        strCve = ""
                    End Try

                    Try
                        decTot = dr1("aSub")
                    Catch ex As Exception
                        decTot = Nothing
                    End Try

                    ' An aSub of 450 against 3000 gives 15; a zero total writes 0. The denominator
                    ' comes from Calcular_Totales over vwCdx, not from the sum of this query's
                    ' rows.
                    If Not decTotVta = 0 Then
                        dr1("aPor") = (decTot / decTotVta) * 100
                    Else
                        dr1("aPor") = 0
                    End If

                    ' A description is found only when a PLU key equals the grouped prefix
                    ' exactly: group "1" matches only key "1", and otherwise an empty description
                    ' is written.
                    Leer_Plu()

                    dr1("aDes") = strDes

                Catch ex As Exception
                End Try

            Next

            cnnBDSum.Close()
            cnnBDSum.Dispose()

            cnnBDPlu.Close()
            cnnBDPlu.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Expects cnnBDSum to be open. Both sums leave out voided lines and PLUs starting with 8893,
    ''' 8894, 8897 or 8898, and a failed query leaves the total at Nothing.
    ''' </summary>
    Private Sub Calcular_Totales()

        strSum = "SELECT SUM(aCan) FROM vwCdx WHERE (NOT (aVod = 'V')) AND (NOT (SUBSTRING(aPlu, 1, 4) = '8893')) AND (NOT (SUBSTRING(aPlu, 1, 4) = '8894')) AND (NOT (SUBSTRING(aPlu, 1, 4) = '8897')) AND (NOT (SUBSTRING(aPlu, 1, 4) = '8898'))"
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            decTotCan = cmdSum.ExecuteScalar
        Catch ex As Exception
            decTotCan = Nothing
        End Try

        strSum = "SELECT SUM(aSub) FROM vwCdx WHERE (NOT (aVod = 'V')) AND (NOT (SUBSTRING(aPlu, 1, 4) = '8893')) AND (NOT (SUBSTRING(aPlu, 1, 4) = '8894')) AND (NOT (SUBSTRING(aPlu, 1, 4) = '8897')) AND (NOT (SUBSTRING(aPlu, 1, 4) = '8898'))"
        cmdSum = New SqlCommand(strSum, cnnBDSum)
        Try
            decTotVta = cmdSum.ExecuteScalar
        Catch ex As Exception
            decTotVta = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Each call builds a new DataSet from strCdx and exposes its default view in davCdx. A failing
    ''' query is swallowed and davCdx keeps the view it had before; the connection is always closed
    ''' in Finally.
    ''' </summary>
    Private Sub Leer_Cdx()

        Try

            cnnBDCdx.ConnectionString = modstrcnnBDPdv
            cnnBDCdx.Open()

            dapCdx.SelectCommand = New SqlCommand(strCdx, cnnBDCdx)
            dasCdx = New DataSet
            dapCdx.Fill(dasCdx, "tabCdx")

            datCdx = dasCdx.Tables("tabCdx")

            If Not dasCdx Is Nothing Then

                davCdx = dasCdx.Tables("tabCdx").DefaultView

            End If

        Catch ex As Exception

        Finally

            dapCdx.Dispose()
            dasCdx.Dispose()

            cnnBDCdx.Close()
            cnnBDCdx.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Expects cnnBDPlu to be open. It resets strDes and bolExiste first, so a missing key yields
    ''' an empty description and False.
    ''' </summary>
    Private Sub Leer_Plu()

        Try

            strDes = ""
            bolExiste = False

            strPlu = "SELECT * FROM PdvPlu " & _
                           "WHERE PdvPlu_Cve = " & PreparaStr(strCve)
            cmdPlu = New SqlCommand(strPlu, cnnBDPlu)
            dapPlu.SelectCommand = New SqlCommand(strPlu, cnnBDPlu)
            darPlu = cmdPlu.ExecuteReader
            If darPlu.HasRows Then
                If darPlu.Read = True Then
                    Try
                        strDes = darPlu.GetString(1).Trim
                    Catch ex As Exception
                        strDes = ""
                    End Try
                    bolExiste = True
                End If
            End If

        Catch ex As Exception

        Finally

            ' The reader must be closed here because the same open connection runs the next row's
            ' lookup, and a SqlConnection allows only one open reader at a time unless multiple
            ' active result sets are enabled.
            cmdPlu.Dispose()
            dapPlu.Dispose()
            darPlu.Close()

        End Try

    End Sub

    Private Sub Leer_Pag()

        Try

            ' Clear empties any tables already in dasPag, so a repeated fill does not add to old
            ' rows.
            dasPag.Clear()

            cnnBDPag.ConnectionString = modstrcnnBDPdv
            cnnBDPag.Open()

            dapPag.SelectCommand = New SqlCommand(strPag, cnnBDPag)
            dapPag.Fill(dasPag, "tabPag")

            davPag = dasPag.Tables("tabPag").DefaultView

            With dasPag

            End With

        Catch ex As Exception

        Finally

            dapPag.Dispose()

            cnnBDPag.Close()
            cnnBDPag.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Sets defaults first, then reads the PdvPrm row keyed "0001" by column position, each column
    ''' with its own fallback. With no such row, the defaults stay and bolExiste stays False.
    ''' </summary>
    Private Sub Leer_Prm()

        Try

            mdecTc = 1.0
            mSvrSmtp = ""
            mCveSmtp = ""
            mSegSmtp = ""
            mPtoSmtp = ""
            mDeEmi = ""
            mPswEmi = ""
            mAsuEmi = ""
            mCopia = ""
            mPac = ""
            mUsuario = ""
            mPswUsuario = ""
            mVecSup = StrDup(8, "4")
            mStaFecVta = "0"
            mintMin1 = 60
            mintMin2 = 120
            mImpSvr = ""

            bolExiste = False

            cnnBDPdv.ConnectionString = modstrcnnBDPdv
            cnnBDPdv.Open()

            strPdv = "SELECT * FROM PdvPrm " & _
                           "WHERE PdvPrm_Cve = " & PreparaStr("0001")
            cmdPdv = New SqlCommand(strPdv, cnnBDPdv)
            dapPdv.SelectCommand = New SqlCommand(strPdv, cnnBDPdv)
            darPdv = cmdPdv.ExecuteReader
            If darPdv.HasRows Then
                If darPdv.Read = True Then
                    Try
                        mdecTc = darPdv.GetDecimal(1)
                    Catch ex As Exception
                        mdecTc = 1.0
                    End Try
                    Try
                        mVecPdv = darPdv.GetString(2)
                    Catch ex As Exception
                        mVecPdv = StrDup(250, "0")
                    End Try
                    ' Takes the first character of mVecPdv as a number; the fallback string of
                    ' zeros gives 0. A non-digit first character makes CType throw, and the outer
                    ' Catch shows the message and skips all later columns.
                    mExhRep = CType(Mid$(mVecPdv, 1, 1), Integer)
                    Try
                        mSvrSmtp = darPdv.GetString(3).Trim
                    Catch ex As Exception
                        mSvrSmtp = ""
                    End Try
                    Try
                        mCveSmtp = darPdv.GetString(4).Trim
                    Catch ex As Exception
                        mCveSmtp = ""
                    End Try
                    Try
                        mSegSmtp = darPdv.GetString(5).Trim
                    Catch ex As Exception
                        mSegSmtp = ""
                    End Try
                    Try
                        mPtoSmtp = darPdv.GetString(6).Trim
                    Catch ex As Exception
                        mPtoSmtp = ""
                    End Try
                    Try
                        mDeEmi = darPdv.GetString(7).Trim
                    Catch ex As Exception
                        mDeEmi = ""
                    End Try
                    Try
                        mPswEmi = darPdv.GetString(8).Trim
                    Catch ex As Exception
                        mPswEmi = ""
                    End Try
                    Try
                        mAsuEmi = darPdv.GetString(9).Trim
                    Catch ex As Exception
                        mAsuEmi = ""
                    End Try
                    Try
                        mMsgEmi = darPdv.GetString(10).Trim
                    Catch ex As Exception
                        mMsgEmi = ""
                    End Try
                    Try
                        mCopia = darPdv.GetString(11).Trim
                    Catch ex As Exception
                        mCopia = ""
                    End Try
                    Try
                        mPac = darPdv.GetInt32(12)
                    Catch ex As Exception
                        mPac = ""
                    End Try
                    Try
                        mUsuario = darPdv.GetString(13).Trim
                    Catch ex As Exception
                        mUsuario = ""
                    End Try
                    Try
                        mPswUsuario = darPdv.GetString(14).Trim
                    Catch ex As Exception
                        mPswUsuario = ""
                    End Try
                    Try
                        strTabPagGrl = darPdv.GetString(15).Trim
                    Catch ex As Exception
                        strTabPagGrl = ""
                    End Try
                    Try
                        mForNot = darPdv.GetString(16).Trim
                    Catch ex As Exception
                        mForNot = "000"
                    End Try
                    Try
                        mintBtn = darPdv.GetInt32(17)
                    Catch ex As Exception
                        mintBtn = 0
                    End Try
                    Try
                        mVecSup = darPdv.GetString(18)
                    Catch ex As Exception
                        mVecSup = StrDup(8, "4")
                    End Try
                    Try
                        mdecCobExc = darPdv.GetDecimal(20)
                    Catch ex As Exception
                        mdecCobExc = 1000
                    End Try
                    Try
                        strVersionSvr = darPdv.GetString(24)
                    Catch ex As Exception
                        strVersionSvr = ""
                    End Try

                    Try
                        mImpSvr = darPdv.GetString(25).Trim
                    Catch ex As Exception
                        mImpSvr = ""
                    End Try


                    Try
                        mStaFecVta = darPdv.GetString(26)
                    Catch ex As Exception
                        mStaFecVta = "0"
                    End Try
                    Try
                        mintMin1 = darPdv.GetInt32(27)
                    Catch ex As Exception
                        mintMin1 = 60
                    End Try
                    Try
                        mintMin2 = darPdv.GetInt32(28)
                    Catch ex As Exception
                        mintMin2 = 120
                    End Try
                    Try
                        mdecCmsGrl = darPdv.GetDecimal(29)
                    Catch ex As Exception
                        mdecCmsGrl = Nothing
                    End Try
                    Try
                        mSuc = darPdv.GetString(34)
                    Catch ex As Exception
                        mSuc = "000"
                    End Try
                    Try
                        mSvrCer = darPdv.GetString(35).Trim
                    Catch ex As Exception
                        mSvrCer = ""
                    End Try
                    Try
                        mSvrRec = darPdv.GetString(36).Trim
                    Catch ex As Exception
                        mSvrRec = ""
                    End Try
                    Try
                        mCodSeg = darPdv.GetString(37)
                    Catch ex As Exception
                        mCodSeg = ""
                    End Try
                    Try
                        mPunReq = darPdv.GetInt32(38)
                    Catch ex As Exception
                        mPunReq = 0
                    End Try
                    Try
                        mMetCanjPun = darPdv.GetString(39)
                    Catch ex As Exception
                        mMetCanjPun = "0"
                    End Try
                    Try
                        mMetAcumPun = darPdv.GetString(40)
                    Catch ex As Exception
                        mMetAcumPun = "0"
                    End Try
                    Try
                        strLicSie = darPdv.GetString(41)
                    Catch ex As Exception
                        strLicSie = ""
                    End Try

                    Try
                        mSvrRfc = darPdv.GetString(42).Trim
                    Catch ex As Exception
                        mSvrRfc = ""
                    End Try

                    Try
                        mNomEmp = darPdv.GetString(43).Trim
                    Catch ex As Exception
                        mNomEmp = ""
                    End Try

                    bolExiste = True
                End If
            End If


        Catch ex As Exception

            MessageBox.Show(ex.Message)

        Finally

            cmdPdv.Dispose()
            dapPdv.Dispose()
            darPdv.Close()

            cnnBDPdv.Close()
            cnnBDPdv.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Reads positional arguments after the program path at index 0: report number, branch name,
    ''' printer, SQL Server instance.
    ''' </summary>
    Private Sub Leer_Instancia()

        Dim i As Integer

        If Environment.GetCommandLineArgs.Count = 1 Then
            MsgBox("Error en Argumentos")
            Me.Close()
            Exit Sub
        End If

        For i = 1 To Environment.GetCommandLineArgs.Count - 1

            Select Case i

                Case 1
                    strRep = Environment.GetCommandLineArgs(i).PadLeft(2, "0"c)

                Case 2

                    strNomSuc = Environment.GetCommandLineArgs(i)

                Case 3

                    strImpSvr = Environment.GetCommandLineArgs(i)

                Case 4

                    modSvrSql = Environment.GetCommandLineArgs(i)
                    ' Keeps the part before the first backslash: "SRV\SQLEXPRESS" gives "SRV", and
                    ' a name without a backslash is kept whole.
                    strSvrPos = modSvrSql.Split("\"c)(0)
                    mServerPos = strSvrPos

                ' Each argument beyond the fourth shows a message and calls Close, but the loop
                ' goes on and Load continues.
                Case Else
                    MsgBox("Error en Argumentos")
                    Me.Close()

            End Select

        Next


    End Sub

    ''' <summary>
    ''' Returns an empty string at once when cnnBDPdv is already open. Otherwise it tries to open
    ''' with modstrcnnBDPdv and returns the exception text on failure. Finally closes and disposes
    ''' the connection either way, so Leer_Prm reopens it from scratch.
    ''' </summary>
    Public Function PruebaConexion_BDPdv( _
                            Optional ByVal UserName As String = "", _
                            Optional ByVal Password As String = "", _
                            Optional ByVal DataSource As String = "") As String

        If cnnBDPdv.State = ConnectionState.Open Then
            Return ""
        End If

        Try
            cnnBDPdv.ConnectionString = modstrcnnBDPdv

            cnnBDPdv.Open()
            Return ""

        Catch ex As Exception
            Return ex.Message
        Finally
            cnnBDPdv.Close()
            cnnBDPdv.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' A blank or whitespace value becomes unquoted NULL, and "= NULL" matches no rows under SQL
    ''' Server's default ANSI_NULLS setting. Otherwise quotes are doubled and the trimmed value
    ''' wrapped: "O'Hara " gives 'O''Hara'.
    ''' </summary>
    Private Function PreparaStr(ByVal strValor As String) As String

        If strValor.Trim = "" Then
            Return "NULL"
        End If

        strValor = Replace(strValor, "'", "''")

        Return "'" & strValor.Trim & "'"

    End Function

    ''' <summary>
    ''' Chooses the report class by modRep, binds the data, sets parameters, points PrintOptions at
    ''' mImpSvr and exports a PDF named after the report under strPathReps\Reps. Errors are shown
    ''' with Err.Number and Err.Description.
    ''' </summary>
    Private Sub Generar_Reporte()

        Cursor.Current = Cursors.WaitCursor

        Select Case modRep

            Case 9  ' Cortesias y Descuentos

                Try

                    Dim rep As New cyrAudDsc

                    strRepPos = "16_CortesiasDescuentos"

                    ' ToTable copies only rows that pass the view's RowFilter, in its Sort order,
                    ' so a sort or filter set by a Rep_ routine takes effect here.
                    datTabla = modDataView.ToTable

                    rep.SetDataSource(datTabla)

                    rep.SetParameterValue("NombreEmpresa", mNomEmp)
                    rep.SetParameterValue("Titulo", "16" & "  CORTESIAS  Y  DESCUENTOS")
                    rep.SetParameterValue("Tarjeta", mEmp & " " & mNomEmpL)
                    rep.SetParameterValue("Terminal", "t" & mPos & "  L" & mLoc)

                    strReporte = strPathReps & "Reps\" & strRepPos & ".pdf"

                    rep.PrintOptions.PrinterName = mImpSvr
                    rep.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, strReporte)

                    Me.Close()

                Catch ex As Exception
                    MessageBox.Show("Error al exhibir reporte:" & Err.Number & " " & Err.Description, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

            Case 10

                Try

                    Dim rep As New cyrAudCan

                    strRepPos = "17_Cancelaciones"

                    datTabla = modDataView.ToTable

                    rep.SetDataSource(datTabla)

                    rep.SetParameterValue("NombreEmpresa", mNomEmp)
                    rep.SetParameterValue("Titulo", "17" & "  CANCELACIONES")
                    rep.SetParameterValue("Tarjeta", mEmp & " " & mNomEmpL)
                    rep.SetParameterValue("Terminal", "t" & mPos & "  L" & mLoc)
                    strReporte = strPathReps & "Reps\" & strRepPos & ".pdf"

                    rep.PrintOptions.PrinterName = mImpSvr
                    rep.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, strReporte)

                    Me.Close()

                Catch ex As Exception
                    MessageBox.Show("Error al exhibir reporte:" & Err.Number & " " & Err.Description, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

            ' Case 11 renders only when mtipRep is 6, as set by Rep_11. Unlike the other cases it
            ' does not close the form itself; Load's final Close ends the run.
            Case 11

                Select Case mtipRep

                    Case 6

                        Try

                            Dim rep As New cyrVtaPlu

                            strRepPos = "11_AltoMovPluPorCantidad"

                            datTabla = modDataView.ToTable

                            rep.SetDataSource(datTabla)

                            rep.SetParameterValue("NombreEmpresa", mNomEmp)
                            rep.SetParameterValue("Titulo", "11" & "  ALTO  MOV  PLU  P/CANTIDAD")
                            rep.SetParameterValue("Tarjeta", mEmp & " " & mNomEmpL)
                            rep.SetParameterValue("Terminal", "t" & mPos & "  L" & mLoc)
                            strReporte = strPathReps & "Reps\" & strRepPos & ".pdf"

                            rep.PrintOptions.PrinterName = mImpSvr
                            rep.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, strReporte)

                        Catch ex As Exception
                            MessageBox.Show("Error al exhibir reporte:" & Err.Number & " " & Err.Description, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try

                End Select

            Case 15

                Try

                    Dim rep As New cyrVtaDia

                    strRepPos = "27_VentasDelDia"

                    datTabla = modDataView.ToTable

                    rep.SetDataSource(datTabla)

                    ' datTabla is reused: the main table is already bound above, and the variable
                    ' now carries the payment rows to the "Pagos" subreport.
                    datTabla = modDataViewPag.ToTable

                    rep.Subreports("Pagos").SetDataSource(datTabla)

                    rep.SetParameterValue("NombreEmpresa", mNomEmp)
                    rep.SetParameterValue("Titulo", "27" & "  VENTAS  DEL  DIA")
                    rep.SetParameterValue("Tarjeta", mEmp & " " & mNomEmpL)
                    rep.SetParameterValue("Terminal", "t" & mPos & "  L" & mLoc)

                    rep.SetParameterValue("Ctas", mCtas)
                    rep.SetParameterValue("VtaTot", mdecVtaTot)
                    rep.SetParameterValue("c91", mdec91)
                    rep.SetParameterValue("c92", mdec92)
                    rep.SetParameterValue("c93", mdec93)
                    rep.SetParameterValue("c94", mdec94)
                    rep.SetParameterValue("c95", mdec95)
                    rep.SetParameterValue("c96", mdec96)
                    rep.SetParameterValue("c97", mdec97)
                    rep.SetParameterValue("c98", mdec98)
                    rep.SetParameterValue("c99", mdec99)
                    rep.SetParameterValue("cProp", mdecPro)
                    rep.SetParameterValue("Pagos", mdecPagos)
                    rep.SetParameterValue("Efectivo", mdecEfeCob)
                    rep.SetParameterValue("Cambio", mdecCam)

                    ' On the report 27 path mdec94 comes unnegated from Calcular_Pagos, so a sum
                    ' of 150 gives c94 as 150 and c94n as -150.
                    rep.SetParameterValue("c94n", -1 * mdec94)

                    strReporte = strPathReps & "Reps\" & strRepPos & ".pdf"

                    rep.PrintOptions.PrinterName = mImpSvr
                    rep.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, strReporte)

                    Me.Close()

                Catch ex As Exception
                    MessageBox.Show("Error al exhibir reporte:" & Err.Number & " " & Err.Description, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

            Case 18

                Try

                    Dim rep As New cyrEstVta

                    strRepPos = "30_EstadisticaDeVentas"

                    datTabla = modDataView.ToTable

                    rep.SetDataSource(datTabla)

                    rep.SetParameterValue("NombreEmpresa", mNomEmp)
                    rep.SetParameterValue("Titulo", "30" & "  ESTADISTICA  DE  VENTAS")
                    rep.SetParameterValue("Tarjeta", mEmp & " " & mNomEmpL)
                    rep.SetParameterValue("Terminal", "t" & mPos & "  L" & mLoc)

                    ' On the report 30 path mdec94 was negated in Rep_30 after mPorCor was
                    ' computed.
                    rep.SetParameterValue("Cortesias", mdec94)
                    rep.SetParameterValue("Cuentas", mCtas)
                    rep.SetParameterValue("Personas", mPers)
                    rep.SetParameterValue("Hombres", mHom)
                    rep.SetParameterValue("Mujeres", mMuj)
                    rep.SetParameterValue("PromCta", mPromCta)
                    rep.SetParameterValue("PromPer", mPromPer)
                    rep.SetParameterValue("Porc", mPorCor)
                    rep.SetParameterValue("PorHom", mPorHom)
                    rep.SetParameterValue("PorMuj", mPorMuj)
                    rep.SetParameterValue("Abierto", mdecTotAbi)

                    strReporte = strPathReps & "Reps\" & strRepPos & ".pdf"

                    rep.PrintOptions.PrinterName = mImpSvr
                    rep.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, strReporte)

                    Me.Close()

                Catch ex As Exception
                    MessageBox.Show("Error al exhibir reporte:" & Err.Number & " " & Err.Description, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

        End Select

    End Sub

    ''' <summary>
    ''' Computes aPor like Cargar_Grid but never writes the description, so Leer_Plu's result is
    ''' left in strDes unused per row. The whole body is inside Try, so Finally closes both
    ''' connections even when Calcular_Totales or the loop throws.
    ''' </summary>
    Private Sub Cargar_GridEmp()

        If davCdx.Count > 0 Then

            Try

                cnnBDSum.ConnectionString = modstrcnnBDPdv
                cnnBDSum.Open()

                cnnBDPlu.ConnectionString = modstrcnnBDPdv
                cnnBDPlu.Open()

                Calcular_Totales()

                For Me.intI = 0 To davCdx.Count - 1

                    Try

                        dr1 = dasCdx.Tables("tabCdx").Rows(intI)

                        Try
                            strCve = dr1("aCve").Trim
                        Catch ex As Exception
                            strCve = ""
                        End Try

                        Try
                            decTot = dr1("aSub")
                        Catch ex As Exception
                            decTot = Nothing
                        End Try

                        If Not decTotVta = 0 Then
                            dr1("aPor") = (decTot / decTotVta) * 100
                        Else
                            dr1("aPor") = 0
                        End If

                        Leer_Plu()

                    Catch ex As Exception
                    End Try

                Next

            Catch ex As Exception

            Finally

                cnnBDSum.Close()
                cnnBDSum.Dispose()

                cnnBDPlu.Close()
                cnnBDPlu.Dispose()

            End Try

        End If

    End Sub

End Class
