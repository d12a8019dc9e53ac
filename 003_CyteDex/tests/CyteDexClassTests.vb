''' <summary>
''' Calls CyteDexClass as a point of sale would, against the printer stand-in, each test in a new
''' working folder so that it starts with an empty printer memory.
''' </summary>
Public Class CyteDexClassTests

    ''' <summary>
    ''' The key that ConfigurarDatosFiscalizacion accepts. With any other key it returns 1 and
    ''' leaves the stored data unchanged.
    ''' </summary>
    Private Const CLAVE As UInt32 = 9426493

    ''' <summary>
    ''' Each call makes a new temporary folder and sets the process-wide current directory to it.
    ''' Printer files, including the paper file read later, are then resolved relative to this fresh
    ''' folder.
    ''' </summary>
    Private Shared Function Impresora() As CyteDexClass
        Dim sCarpeta = Path.Combine(Path.GetTempPath(), "CyteDex-" & Path.GetRandomFileName())
        Directory.CreateDirectory(sCarpeta)
        Directory.SetCurrentDirectory(sCarpeta)
        Dim oImpresora As New CyteDexClass
        ' Opens port 3 at 9600 baud; 0 means the port opened.
        Assert.Equal(0UI, oImpresora.AbrirPuerto(3, CyteDexClass.vBaud_9600))
        Return oImpresora
    End Function

    ''' <summary>
    ''' Issues one document with two items. The first is 2000 quantity units (2 units, since 2000 ×
    ''' 1250 totals 2500) at uiPrecio with tax type btImpuesto; the second is an exempt PAN line
    ''' worth 300. The document is paid with 100000 in cash.
    ''' </summary>
    Private Shared Sub Vender(oImpresora As CyteDexClass, btTipo As Byte, uiPrecio As UInt32, btImpuesto As Byte)
        Assert.Equal(0UI, oImpresora.AbrirCF(btTipo, "01", "02", "CLIENTE", "8-1-1", 7, "", "", "", 1))
        Assert.Equal(0UI, oImpresora.ItemCF(0, "CAFE", "C001", 2000, "UN", uiPrecio, btImpuesto))
        Assert.Equal(0UI, oImpresora.ItemCF(0, "PAN", "P001", 1000, "UN", 300, 0))
        Assert.Equal(0UI, oImpresora.PagoCF(1, 0, "EFECTIVO", 100000))
        Assert.Equal(0UI, oImpresora.CerrarCF())
    End Sub

    ''' <summary>
    ''' Z 1 on 2026-12-10 holds invoice 1; Z 2 on 2026-12-11 holds invoice 2 and credit note 1.
    ''' </summary>
    Private Shared Function DosJornadas() As CyteDexClass
        Dim oImpresora = Impresora()
        ' The clock is set before each day's sales so that each Z closure carries the date the
        ' range tests filter on.
        oImpresora.ConfigurarFechaHora("20261210", "090000")
        ' Invoice 1: CAFE 2 × 1250 = 2500 at tax type 1, plus 300 exempt.
        Vender(oImpresora, 0, 1250, 1)
        Assert.Equal(0UI, oImpresora.ReporteZ())
        oImpresora.ConfigurarFechaHora("20261211", "090000")
        ' Invoice 2: CAFE 2 × 1000 = 2000 at tax type 2.
        Vender(oImpresora, 0, 1000, 2)
        ' Type 1 opens a credit note: 2 × 500 = 1000 at tax type 1.
        Vender(oImpresora, 1, 500, 1)
        Assert.Equal(0UI, oImpresora.ReporteZ())
        Return oImpresora
    End Function

    <Fact>
    Public Sub JornadaFiscalTrasUnComprobante()
        Dim oImpresora = Impresora()
        Vender(oImpresora, 0, 1250, 1)

        Assert.Equal(0UI, oImpresora.InformacionJornadaFiscal())
        With oImpresora.RetornoDatosMemoriaFiscal
            ' No Z has been closed yet, so the open day reports number 1.
            Assert.Equal(1US, .usNumeroZ)
            Assert.Equal(300UI, .uiMontoExentoFacturas)
            ' 2 units × 1250 = 2500. The tax is 2500 × 700 / 10000 = 175, where 700 is the default
            ' usTasa1 shown by ConfigurarDatosFiscalizacionSoloConSuClave.
            Assert.Equal(2500UI, .uiMontoFacturas1)
            Assert.Equal(175UI, .uiMontoImpuestoFacturas1)
            Assert.Equal(1UI, .uiNumeroFacturaInicial)
            Assert.Equal(1UI, .uiNumeroFacturaFinal)
        End With
    End Sub

    <Fact>
    Public Sub TotalesSobre2147483647EnJornadaYMemoriaFiscal()
        Dim oImpresora = Impresora()
        ' Two exempt invoices of 1500000000 each sum to 3000000000, which is above the signed
        ' 32-bit maximum of 2147483647.
        For i = 1 To 2
            Assert.Equal(0UI, oImpresora.AbrirCF(0, "01", "02", "CLIENTE", "8-1-1", 7, "", "", "", 1))
            Assert.Equal(0UI, oImpresora.ItemCF(0, "LOTE", "L001", 1000, "UN", 1500000000UI, 0))
            Assert.Equal(0UI, oImpresora.PagoCF(1, 0, "EFECTIVO", 1500000000UI))
            Assert.Equal(0UI, oImpresora.CerrarCF())
        Next

        Assert.Equal(0UI, oImpresora.InformacionJornadaFiscal())
        ' The same unsigned total must come through in the open-day data, the fiscal memory read
        ' and the fiscal memory report after the Z.
        Assert.Equal(3000000000UI, oImpresora.RetornoDatosMemoriaFiscal.uiMontoExentoFacturas)
        Assert.Equal(0UI, oImpresora.ReporteZ())
        Assert.Equal(0UI, oImpresora.IniciarLecturaMfRangoCierresZ(1, 1))
        Assert.Equal(0UI, oImpresora.ObtenerDatosLecturaMf())
        Assert.Equal(3000000000UI, oImpresora.RetornoDatosMemoriaFiscal.uiMontoExentoFacturas)
        Assert.Equal(0UI, oImpresora.FinalizarLecturaMf())
        Assert.Equal(0UI, oImpresora.IniciarReporteMfRangoCierresZ(1, 1))
        Assert.Equal(0UI, oImpresora.ObtenerDatosReporteMf())
        Assert.Equal(3000000000UI, oImpresora.RetornoDatosMemoriaFiscal.uiMontoExentoFacturas)
    End Sub

    <Fact>
    Public Sub ReporteMemoriaFiscalPorCierresZYPorFechas()
        Dim oImpresora = DosJornadas()

        Assert.Equal(0UI, oImpresora.IniciarReporteMfRangoCierresZ(2, 2))
        ' Z range 2-2 covers one closure, so one record.
        Assert.Equal(1UI, oImpresora.RetornoIniciarReporte.uiCantidadRegistros)
        Assert.Equal(0UI, oImpresora.ObtenerDatosReporteMf())
        With oImpresora.RetornoDatosMemoriaFiscal
            Assert.Equal(2US, .usNumeroZ)
            Assert.Equal("20261211", .sFechaZ)
            Assert.Equal(2000UI, .uiMontoFacturas2)
            ' 2 × 1000 at tax type 2 gives 2000, with tax 200 (10%). The credit note gives 2 × 500
            ' = 1000, with tax 70 (7%).
            Assert.Equal(200UI, .uiMontoImpuestoFacturas2)
            Assert.Equal(1000UI, .uiMontoNotasCredito1)
            Assert.Equal(70UI, .uiMontoImpuestoNotasCredito1)
            Assert.Equal(1UI, .uiCantidadNotasCredito)
        End With
        Assert.Equal(0UI, oImpresora.FinalizarReporteMf())

        ' Dates 20261201-20261210 only include Z 1, closed on 20261210.
        Assert.Equal(0UI, oImpresora.IniciarReporteMfRangoFechas(CyteDexClass.vModoReporte_Dias, "20261201", "20261210"))
        Assert.Equal(1UI, oImpresora.RetornoIniciarReporte.uiCantidadRegistros)
        Assert.Equal(0UI, oImpresora.ObtenerDatosReporteMf())
        Assert.Equal(1US, oImpresora.RetornoDatosMemoriaFiscal.usNumeroZ)
        Assert.Equal(2500UI, oImpresora.RetornoDatosMemoriaFiscal.uiMontoFacturas1)
        Assert.Equal(0UI, oImpresora.FinalizarReporteMf())
        ' The printed paper text is written to the working folder that Impresora set.
        Dim sPapel = File.ReadAllText("fenvalix-COM3.txt")
        ' The header shows the range and the record count, followed by the first closure.
        Assert.Contains("REPORTE MEMORIA FISCAL Z 2-2  1 REGISTROS" & vbLf & "Z No 2  20261211", sPapel)
        Assert.Contains("REPORTE MEMORIA FISCAL 20261201-20261210  1 REGISTROS" & vbLf & "Z No 1  20261210", sPapel)
    End Sub

    <Fact>
    Public Sub LecturaMemoriaFiscalPorCierresZYPorFechas()
        Dim oImpresora = DosJornadas()

        ' Records come back in Z order, one per ObtenerDatosLecturaMf call.
        Assert.Equal(0UI, oImpresora.IniciarLecturaMfRangoCierresZ(1, 2))
        Assert.Equal(2UI, oImpresora.RetornoIniciarReporte.uiCantidadRegistros)
        Assert.Equal(0UI, oImpresora.ObtenerDatosLecturaMf())
        Assert.Equal(1US, oImpresora.RetornoDatosMemoriaFiscal.usNumeroZ)
        Assert.Equal(0UI, oImpresora.ObtenerDatosLecturaMf())
        Assert.Equal(2US, oImpresora.RetornoDatosMemoriaFiscal.usNumeroZ)
        ' Invoice numbers continue across closures, so Z 2 ends at invoice 2.
        Assert.Equal(2UI, oImpresora.RetornoDatosMemoriaFiscal.uiNumeroFacturaFinal)
        Assert.Equal(0UI, oImpresora.FinalizarLecturaMf())

        ' Only Z 2 falls between 20261211 and 20261231.
        Assert.Equal(0UI, oImpresora.IniciarLecturaMfRangoFechas("20261211", "20261231"))
        Assert.Equal(1UI, oImpresora.RetornoIniciarReporte.uiCantidadRegistros)
        Assert.Equal(0UI, oImpresora.ObtenerDatosLecturaMf())
        Assert.Equal(2US, oImpresora.RetornoDatosMemoriaFiscal.usNumeroZ)
        Assert.Equal(0UI, oImpresora.FinalizarLecturaMf())
    End Sub

    <Fact>
    Public Sub ReporteMemoriaAuditoriaConFiltro()
        Dim oImpresora = DosJornadas()

        ' The mask keeps only the credit-note bit, so of the two documents dated 20261211 only
        ' credit note 1 is selected.
        Assert.Equal(0UI, oImpresora.IniciarReporteMaRangoFechas("20261211", "20261211", 1US << CyteDexClass.vTipoAbrirCF_NotaCredito))
        Assert.Equal(1UI, oImpresora.RetornoIniciarReporte.uiCantidadRegistros)
        Assert.Equal(0UI, oImpresora.ObtenerDatosReporteMa())
        With oImpresora.RetornoDatosMaestroTransacciones
            ' The document type matches the btTipo of 1 that was passed to AbrirCF for the credit
            ' note.
            Assert.Equal(1US, .usTipoDocumento)
            Assert.Equal(1UI, .uiNumeroDocumento)
            ' 2 × 500 = 1000, and 7% of that is 70.
            Assert.Equal(1000UI, .uiMontoVenta1)
            Assert.Equal(70UI, .uiMontoImpuesto1)
        End With
        Assert.Equal(0UI, oImpresora.FinalizarReporteMa())

        ' A filter of 0 keeps every type, giving invoice 1, invoice 2 and credit note 1.
        Assert.Equal(0UI, oImpresora.IniciarReporteMaRangoCierresZ(1, 2, 0))
        Assert.Equal(3UI, oImpresora.RetornoIniciarReporte.uiCantidadRegistros)
        Assert.Equal(0UI, oImpresora.ObtenerDatosReporteMa())
        Assert.Equal(0UI, oImpresora.FinalizarReporteMa())
        ' The first record printed is invoice 1 from 20261210.
        Assert.Contains("REPORTE MEMORIA AUDITORIA Z 1-2  3 REGISTROS" & vbLf & "FACTURA 00000001 20261210", File.ReadAllText("fenvalix-COM3.txt"))
    End Sub

    <Fact>
    Public Sub LecturaMemoriaAuditoriaConItems()
        Dim oImpresora = DosJornadas()

        ' Only invoice 1 is dated 20261210, so there is one master record with two detail items.
        Assert.Equal(0UI, oImpresora.IniciarLecturaMaRangoFechas("20261210", "20261210"))
        Assert.Equal(1UI, oImpresora.RetornoIniciarReporte.uiCantidadRegistros)
        ' The master record must be read before its detail lines.
        Assert.Equal(0UI, oImpresora.ObtenerDatosMaestroMa())
        Assert.Equal(2US, oImpresora.RetornoDatosMaestroTransacciones.usCantidadItems)
        ' Detail lines come back in the order ItemCF added them: CAFE first, then PAN.
        Assert.Equal(0UI, oImpresora.ObtenerDatosDetalleMa())
        With oImpresora.RetornoDatosDetalleTransacciones
            Assert.Equal("C001", .sCodigo)
            Assert.Equal("CAFE", .sDescripcion)
            Assert.Equal(2000UI, .uiCantidad)
            Assert.Equal(1250UI, .uiPrecio)
            Assert.Equal(CByte(1), .bTipoImpuesto)
        End With
        Assert.Equal(0UI, oImpresora.ObtenerDatosDetalleMa())
        Assert.Equal("PAN", oImpresora.RetornoDatosDetalleTransacciones.sDescripcion)
        Assert.Equal(0UI, oImpresora.FinalizarLecturaMa())

        ' Z 2 holds invoice 2 and credit note 1; invoice 2 comes first, and its first item CAFE
        ' costs 1000.
        Assert.Equal(0UI, oImpresora.IniciarReporteMaRangoCierresZ(2, 2))
        Assert.Equal(2UI, oImpresora.RetornoIniciarReporte.uiCantidadRegistros)
        Assert.Equal(0UI, oImpresora.ObtenerDatosMaestroMa())
        Assert.Equal(2UI, oImpresora.RetornoDatosMaestroTransacciones.uiNumeroDocumento)
        Assert.Equal(0UI, oImpresora.ObtenerDatosDetalleMa())
        Assert.Equal(1000UI, oImpresora.RetornoDatosDetalleTransacciones.uiPrecio)
        Assert.Equal(0UI, oImpresora.FinalizarLecturaMa())
    End Sub

    <Fact>
    Public Sub ConfigurarDatosFiscalizacionSoloConSuClave()
        Dim oImpresora = Impresora()

        ' Key 1234 is rejected with 1. The stored data keeps its empty company name and the
        ' default usTasa1 of 700.
        Assert.Equal(1UI, oImpresora.ConfigurarDatosFiscalizacion("EMPRESA", "CALLE 1", "8-9-9", 3, "TIENDA", "DISTRIBUIDOR", "1-2-3", 4, 1200, 1000, 1500, 0, 0, 1234))
        Assert.Equal(0UI, oImpresora.ObtenerDatosFiscalizacion())
        Assert.Equal("", oImpresora.RetornoObtenerDatosFiscalizacion.sRazonSocialContribuyente)
        Assert.Equal(700US, oImpresora.RetornoObtenerDatosFiscalizacion.usTasa1)

        Assert.Equal(0UI, oImpresora.ConfigurarDatosFiscalizacion("EMPRESA", "CALLE 1", "8-9-9", 3, "TIENDA", "DISTRIBUIDOR", "1-2-3", 4, 1200, 1000, 1500, 0, 0, CLAVE))
        Assert.Equal(0UI, oImpresora.ObtenerDatosFiscalizacion())
        With oImpresora.RetornoObtenerDatosFiscalizacion
            ' After the call with the right key, each text and number field is read back exactly
            ' as it was passed.
            Assert.Equal({"EMPRESA", "CALLE 1", "8-9-9", "TIENDA", "DISTRIBUIDOR", "1-2-3"},
                         {.sRazonSocialContribuyente, .sDireccionFiscalContribuyente, .sRucContribuyente, .sNombreComercial, .sRazonSocialDistribuidor, .sRucDistribuidor})
            Assert.Equal({3US, 4US, 1200US, 1000US, 1500US, 0US}, {.usDvContribuyente, .usDvDistribuidor, .usTasa1, .usTasa2, .usTasa3, .usTasa4})
        End With

        Assert.Equal(0UI, oImpresora.AbrirCF(0, "01", "02", "CLIENTE", "8-1-1", 7, "", "", "", 1))
        Assert.Equal(0UI, oImpresora.ItemCF(0, "CAFE", "C001", 2000, "UN", 1250, 1))
        Assert.Equal(0UI, oImpresora.SubtotalCF(0))
        ' The new usTasa1 of 1200 applies to the next sale: 2 × 1250 = 2500, and 12% of that is
        ' 300.
        Assert.Equal(300UI, oImpresora.RetornoSubtotalCF.uiMontoImpuesto1)
    End Sub

    <Fact>
    Public Sub EjemploImprimeJornadaMemoriaFiscalYDocumentosConItems()
        ' DosJornadas leaves the printer files in the current folder, and the example program
        ' reads them from there through WorkingDirectory.
        DosJornadas()
        ' The example is run under mono with the port, the Z range 1-2 and the date range
        ' 20261201-20261231.
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CyteDexEjemplo.exe") & """ COM3 1 2 20261201 20261231")
        psi.WorkingDirectory = Directory.GetCurrentDirectory()
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Dim sSalida As String
        Using p = Process.Start(psi)
            ' CRLF is turned into LF so the vbLf patterns below match on any platform. Output is
            ' read fully before WaitForExit so a full pipe cannot block the child process.
            sSalida = p.StandardOutput.ReadToEnd().Replace(vbCrLf, vbLf)
            p.WaitForExit()
        End Using

        ' After two Z closures the open day is Z 3.
        Assert.Contains("JORNADA FISCAL" & vbLf & "  usNumeroZ = 3" & vbLf, sSalida)
        Assert.Contains("MEMORIA FISCAL" & vbLf & "  usNumeroZ = 1" & vbLf, sSalida)
        Assert.Contains("MEMORIA FISCAL" & vbLf & "  usNumeroZ = 2" & vbLf, sSalida)
        Assert.Contains("  uiMontoFacturas2 = 2000" & vbLf & "  uiMontoImpuestoFacturas2 = 200" & vbLf, sSalida)
        ' Splitting on a marker yields one more piece than the number of matches. So 4 pieces
        ' means three DOCUMENTO blocks (two invoices, one credit note), and 7 pieces means six
        ' ITEM blocks (two per document).
        Assert.Equal(4, sSalida.Split({"DOCUMENTO" & vbLf}, StringSplitOptions.None).Length)
        Assert.Equal(7, sSalida.Split({"ITEM" & vbLf}, StringSplitOptions.None).Length)
        Assert.Contains("  sDescripcion = PAN" & vbLf, sSalida)
    End Sub

    <Fact>
    Public Sub SiguienteTrasElUltimoRegistroSeRechaza()
        Dim oImpresora = DosJornadas()

        ' The range reaches 5, but only Z 2 exists from 2 onward. The first read succeeds and the
        ' second is rejected.
        Assert.Equal(0UI, oImpresora.IniciarLecturaMfRangoCierresZ(2, 5))
        Assert.Equal(0UI, oImpresora.ObtenerDatosLecturaMf())
        Assert.NotEqual(0UI, oImpresora.ObtenerDatosLecturaMf())
        Assert.Equal(0UI, oImpresora.FinalizarLecturaMf())

        Assert.Equal(0UI, oImpresora.IniciarLecturaMaRangoFechas("20261210", "20261210"))
        Assert.Equal(0UI, oImpresora.ObtenerDatosMaestroMa())
        Assert.Equal(0UI, oImpresora.ObtenerDatosDetalleMa())
        ' Invoice 1 has exactly two items, so the third detail read fails. The next master read
        ' also fails because that date holds only one document.
        Assert.Equal(0UI, oImpresora.ObtenerDatosDetalleMa())
        Assert.NotEqual(0UI, oImpresora.ObtenerDatosDetalleMa())
        Assert.NotEqual(0UI, oImpresora.ObtenerDatosMaestroMa())
        ' Finishing still returns 0 after the rejected reads.
        Assert.Equal(0UI, oImpresora.FinalizarLecturaMa())
    End Sub

End Class
