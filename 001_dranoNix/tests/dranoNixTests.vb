''' <summary>
''' Runs dranoNix.exe under Mono as its users do, in a new folder with infiles/ and outfiles/, and
''' reads its answer file, its console and the printer stand-in's paper.
''' </summary>
Public Class dranoNixTests

    ''' <summary>
    ''' Twelve zeros is the width of every amount field in an answer; the full-sale test uses it for
    ''' the eight empty sale and tax fields of rates 2 to 5.
    ''' </summary>
    Private Const CERO As String = "000000000000"

    ''' <summary>
    ''' Each test gets its own random temp folder, so answer, paper and state files from different
    ''' runs never mix; with no lines it writes an empty VENTAS.TXT.
    ''' </summary>
    Private Shared Function Carpeta(ParamArray sLineas() As String) As String
        Dim sCarpeta = Path.Combine(Path.GetTempPath(), "dranoNix-" & Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(sCarpeta, "infiles"))
        Directory.CreateDirectory(Path.Combine(sCarpeta, "outfiles"))
        File.WriteAllLines(Path.Combine(sCarpeta, "infiles", "VENTAS.TXT"), sLineas)
        Return sCarpeta
    End Function

    Private Shared Function Ejecutar(sCarpeta As String, sArgumentos As String) As String
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dranoNix.exe") & """ " & sArgumentos)
        ' The program resolves infiles/, outfiles/, config.dat and its paper file against this
        ' folder.
        psi.WorkingDirectory = sCarpeta
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        ' MONO_IOMAP=all makes Mono match file names case-insensitively and accept backslash
        ' paths, so the program's paths resolve on Linux.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(psi)
            ' The output is read to the end before waiting; waiting first could hang if the child
            ' fills the pipe buffer.
            Dim sSalida = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return sSalida
        End Using
    End Function

    Private Shared Function Respuestas(sCarpeta As String) As String()
        ' Answers land in outfiles/OUT_VENTAS.TXT, one line per command in input order, which is
        ' why tests index them by position.
        Ejecutar(sCarpeta, "COM3 VENTAS.TXT")
        Return File.ReadAllLines(Path.Combine(sCarpeta, "outfiles", "OUT_VENTAS.TXT"))
    End Function

    Private Shared Function Papel(sCarpeta As String) As String
        ' The paper file is named after the port, so it matches the COM3 passed by Respuestas.
        Return File.ReadAllText(Path.Combine(sCarpeta, "fenvalix-COM3.txt"))
    End Function

    <Fact>
    Public Sub VentaCompletaCalculaImpuestosDescuentoPagoYCierre()
        ' Quantities are in thousandths and the discount in hundredths of a percent: PAN 3000 x
        ' 100 gives exempt 300, CAFE 2000 x 1250 gives 2500 with tax 175 (7%), total 2975; 10% off
        ' gives 2677.5, rounded to 2678; paying 5000 leaves change 2322.
        Dim r = Respuestas(Carpeta("<CONFIGURAR_FECHA_HORA,20261215,101500>",
                                   "<ABRIR_CF,0,01,02,CLIENTE,8-123-456,07,,,,001>",
                                   "<ITEM_CF,00,CAFE MOLIDO,C001,2000,UN,1250,1>",
                                   "<ITEM_CF,00,PAN,P001,3000,UN,100,0>",
                                   "<SUBTOTAL_CF,0>",
                                   "<DESC_REC_CF,0,DESCUENTO,1000>",
                                   "<PAGO_CF,1,00,EFECTIVO,5000>",
                                   "<CERRAR_CF>",
                                   "<INFORMACION_CF>"))

        Assert.Equal("<ABRIR_CF,OK,00000001>", r(1))
        Assert.Equal("<ITEM_CF,OK,00002>", r(3))
        Assert.Equal("<SUBTOTAL_CF,OK,000000000300,000000002500,000000000175," & String.Join(",", Enumerable.Repeat(CERO, 8)) & ",000000002975,00000002>", r(4))
        Assert.Equal("<DESC_REC_CF,OK,000000002678>", r(5))
        Assert.Equal("<PAGO_CF,OK,000000000000,000000002322>", r(6))
        Assert.Equal("<CERRAR_CF,OK,000000002678,00000001>", r(7))
        ' Field 5 (the time) and fields 12 to 15 are skipped because they vary or are not checked;
        ' the 270, 2250 and 158 are the 300, 2500 and 175 after the 10% discount, and 280 is 10%
        ' of 300 + 2500.
        Dim sCampos = r(8).Split(","c)
        Assert.Equal("<INFORMACION_CF,OK,00,00000001,20261215", String.Join(",", sCampos, 0, 5))
        Assert.Equal("8-123-456,07,CLIENTE,000000000270,000000002250,000000000158", String.Join(",", sCampos, 6, 6))
        Assert.Equal("000000000000,000000000000,000000000280,0002,0,00000000,>", String.Join(",", sCampos, 16, 7))
    End Sub

    <Fact>
    Public Sub DocumentoNoFiscalLlegaAlPapel()
        ' Everything after the first comma is one text field, so the comma inside LINEA UNO stays
        ' in the printed line.
        Dim sCarpeta = Carpeta("<ABRIR_DNF>", "<TEXTO_DNF,LINEA UNO, CON COMA>", "<TEXTO_DNF,SEGUNDA>", "<CERRAR_DNF>")

        Assert.Equal({"<ABRIR_DNF,OK,>", "<TEXTO_DNF,OK,>", "<TEXTO_DNF,OK,>", "<CERRAR_DNF,OK,00000001>"}, Respuestas(sCarpeta))
        Assert.Contains("LINEA UNO, CON COMA" & vbLf & "SEGUNDA" & vbLf, Papel(sCarpeta))
    End Sub

    <Fact>
    Public Sub RelojSeConfiguraYSeLee()
        Dim r = Respuestas(Carpeta("<CONFIGURAR_FECHA_HORA,20300228,235958>", "<OBTENER_FECHA_HORA>"))

        Assert.Equal("<CONFIGURAR_FECHA_HORA,OK,>", r(0))
        ' The clock keeps running from the set time, so the pattern allows a second or two and the
        ' rollover into 1 March, 2030 not being a leap year.
        Assert.Matches("^<OBTENER_FECHA_HORA,OK,(20300228,2359[5][89]|20300301,00000[0-9])>$", r(1))
    End Sub

    <Fact>
    Public Sub EncabezadoYColaSeConfiguranYSeLeen()
        Dim r = Respuestas(Carpeta("<CONFIGURAR_HEADER,1,TIENDA CENTRAL, S.A.>", "<CONFIGURAR_TRAILER,6,GRACIAS>",
                                   "<OBTENER_HEADER,1>", "<OBTENER_TRAILER,6>", "<OBTENER_HEADER,2>"))

        Assert.Equal({"<CONFIGURAR_HEADER,OK,>", "<CONFIGURAR_TRAILER,OK,>", "<OBTENER_HEADER,OK,TIENDA CENTRAL, S.A.>",
                      "<OBTENER_TRAILER,OK,GRACIAS>", "<OBTENER_HEADER,OK,>"}, r)
    End Sub

    <Fact>
    Public Sub EstadoEIdentidadDeLaImpresora()
        Dim r = Respuestas(Carpeta("<OBTENER_ESTADO>", "<CERRAR_CF>", "<OBTENER_ESTADO>", "<ABRIR_DNF>", "<OBTENER_ESTADO>",
                                   "<OBTENER_PC>", "<OBTENER_SERIAL>", "<OBTENER_FISCAL>"))

        ' Only the answers after the lone CERRAR_CF and the ABRIR_DNF are compared; the 0004
        ' follows the rejected close and the 2 follows opening a non-fiscal document.
        Assert.Equal("<OBTENER_ESTADO,OK,0000,0,NO FISCALIZADA>", r(0))
        Assert.Equal("<OBTENER_ESTADO,OK,0004,0,NO FISCALIZADA>", r(2))
        Assert.Equal("<OBTENER_ESTADO,OK,0000,2,NO FISCALIZADA>", r(4))
        Assert.Equal("<OBTENER_PC,OK,591,01,00,STANDIN,FPI-SIM,1,100,120,100,120>", r(5))
        Assert.Equal("<OBTENER_SERIAL,OK,SIM0000001,PRN0000001,KIT0000001,MF00000001,MA00000001>", r(6))
        Assert.Equal("<OBTENER_FISCAL,OK,,,,00,,,,00,0700,1000,1500,0000>", r(7))
    End Sub

    <Fact>
    Public Sub ReporteXYReporteZ()
        Dim sCarpeta = Carpeta("<ABRIR_CF,0,01,02,CLIENTE,1,01,,,,001>", "<ITEM_CF,00,PAN,P001,1000,UN,100,0>",
                               "<PAGO_CF,1,00,EFECTIVO,100>", "<CERRAR_CF>", "<REPORTE_X>", "<REPORTE_Z>", "<REPORTE_Z>")
        Dim r = Respuestas(sCarpeta)

        ' Skip(4) drops the four sale answers; the X report leaves the totals, the first Z shows
        ' the sale of 1000 x 100 / 1000 = 100 and the second Z shows 0 with its number advanced.
        Assert.Equal({"<REPORTE_X,OK,>", "<REPORTE_Z,OK,00000001>", "<REPORTE_Z,OK,00000002>"}, r.Skip(4))
        Dim sPapel = Papel(sCarpeta)
        Assert.Matches("REPORTE X No 1 [^\n]*\nFACTURA EXENTO 100\n", sPapel)
        Assert.Matches("REPORTE Z No 1 [^\n]*\nFACTURA EXENTO 100\n", sPapel)
        Assert.Matches("REPORTE Z No 2 [^\n]*\nFACTURA EXENTO 0\n", sPapel)
    End Sub

    <Fact>
    Public Sub PapelGavetasYFuente()
        Dim sCarpeta = Carpeta("<AVANZA_PAPEL,3>", "<GAVETA_A>", "<GAVETA_B>", "<OBTENER_ESTADO_IMP>", "<OBTENER_ESTADO_IMP>",
                               "<CONFIGURAR_FUENTE,2>")

        Assert.Equal({"<AVANZA_PAPEL,OK,>", "<GAVETA_A,OK,>", "<GAVETA_B,OK,>", "<OBTENER_ESTADO_IMP,OK,0003>",
                      "<OBTENER_ESTADO_IMP,OK,0000>", "<CONFIGURAR_FUENTE,OK,>"}, Respuestas(sCarpeta))
        ' Only the three paper feeds reach the paper; the status shows 0003 after both drawers and
        ' 0000 on the next read.
        Assert.Equal(vbLf & vbLf & vbLf, Papel(sCarpeta))
    End Sub

    <Fact>
    Public Sub BusquedaReimpresionDelComprobanteCerrado()
        Dim sCarpeta = Carpeta("<ABRIR_CF,0,01,02,CLIENTE,8-123-456,07,,,,001>", "<ITEM_CF,00,CAFE,C001,2000,UN,1250,1>",
                               "<PAGO_CF,1,00,EFECTIVO,3000>", "<CERRAR_CF>", "<BUSQUEDA_REIMPRESION,1,0,1>",
                               "<BUSQUEDA_REIMPRESION,0,0,2>")
        Dim r = Respuestas(sCarpeta)

        Assert.StartsWith("<BUSQUEDA_REIMPRESION,OK,0,1,", r(4))
        ' Reprint answers carry unpadded numbers, so the check digit 07 comes back as 7, and the
        ' copy is printed with a COPIA mark.
        Assert.EndsWith(",8-123-456,7,CLIENTE,0,2500,175,0,0,0,0,0,0,0,1,0,0,>", r(4))
        Assert.Equal("<BUSQUEDA_REIMPRESION,ERROR>", r(5))
        Assert.Contains("*** COPIA *** FACTURA 00000001", Papel(sCarpeta))
    End Sub

    <Fact>
    Public Sub ArrancaDesdeConfigDat()
        Dim sCarpeta = Carpeta("<OBTENER_HEADER,1>")
        File.WriteAllLines(Path.Combine(sCarpeta, "config.dat"), {"<COM5>", "<VENTAS.TXT>", "<DEBUG,N>", "<RUTA,.>"})

        Assert.Contains("Puerto: COM5", Ejecutar(sCarpeta, ""))
        Assert.Equal({"<OBTENER_HEADER,OK,>"}, File.ReadAllLines(Path.Combine(sCarpeta, "outfiles", "OUT_VENTAS.TXT")))
        Assert.True(File.Exists(Path.Combine(sCarpeta, "fenvalix-COM5.dat")))
    End Sub

    <Fact>
    Public Sub ParametroErroneoTerminaLaCorrida()
        ' A non-numeric quantity stops the run, so neither the item nor the CANCELAR_CF after it
        ' gets an answer.
        Dim r = Respuestas(Carpeta("<ABRIR_CF,0,01,02,CLIENTE,1,01,,,,001>", "<ITEM_CF,00,PAN,P001,MUCHO,UN,100,0>", "<CANCELAR_CF>"))

        Assert.Equal({"<ABRIR_CF,OK,00000001>"}, r)
    End Sub

    <Fact>
    Public Sub ComandoRechazadoRespondeError()
        Dim r = Respuestas(Carpeta("<ABRIR_CF,0,01,02,CLIENTE,1,01,,,,001>", "<ITEM_CF,00,PAN,P001,1000,UN,100,0>", "<NO_EXISTE,1>",
                                   "<CERRAR_CF>", "<REPORTE_Z>", "<CONFIGURAR_HEADER,9,MAL>", "<CONFIGURAR_FECHA_HORA,20261340,101500>",
                                   "<PAGO_CF,1,00,EFECTIVO,100>", "<CERRAR_CF>"))

        Assert.Equal({"<NO_EXISTE,ERROR>", "<CERRAR_CF,ERROR>", "<REPORTE_Z,ERROR>", "<CONFIGURAR_HEADER,ERROR>", "<CONFIGURAR_FECHA_HORA,ERROR>",
                      "<PAGO_CF,OK,000000000000,000000000000>", "<CERRAR_CF,OK,000000000100,00000001>"}, r.Skip(2))
    End Sub

    <Fact>
    Public Sub PuertoQueNoAbre()
        ' A port that cannot be opened is reported on the console and leaves no answer file to
        ' read.
        Assert.Contains("No se puede abrir el puerto COM0", Ejecutar(Carpeta(), "COM0 VENTAS.TXT"))
    End Sub

    <Fact>
    Public Sub ArgumentoInvalido()
        Assert.Contains("Argumentos inválidos", Ejecutar(Carpeta(), "LPT1 VENTAS.TXT"))
    End Sub

    <Fact>
    Public Sub AcentosYEnheIdaYVuelta()
        Dim r = Respuestas(Carpeta("<ABRIR_CF,0,01,02,JOSÉ PEÑA ACCIÓN,1,01,,,,001>", "<INFORMACION_CF>"))

        ' Field 8 of the information answer is the customer name, so accents and Ñ must survive
        ' both reading VENTAS.TXT and writing the answer.
        Assert.Equal("JOSÉ PEÑA ACCIÓN", r(1).Split(","c)(8))
    End Sub

End Class
