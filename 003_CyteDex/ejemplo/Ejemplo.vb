''' <summary>
''' Ejemplo de CyteDex: CyteDexEjemplo COMn ZINICIO ZFIN AAAAMMDD AAAAMMDD abre el puerto, imprime la
''' jornada fiscal, lee la memoria fiscal de los cierres Z ZINICIO a ZFIN, lee la memoria de auditoria
''' de las fechas dadas, cada documento con sus items, y cierra el puerto.
''' </summary>
Module Ejemplo

    Private Fenvalix As New CyteDex.CyteDexClass

    ''' <summary>
    ''' Imprime cada campo de un registro devuelto por CyteDex, uno por linea.
    ''' </summary>
    Private Sub Imprimir(ByVal sTitulo As String, ByVal oRegistro As Object)
        Console.WriteLine(sTitulo)
        For Each fiCampo In oRegistro.GetType().GetFields()
            Console.WriteLine("  " & fiCampo.Name & " = " & Convert.ToString(fiCampo.GetValue(oRegistro)))
        Next
    End Sub

    Sub Main(ByVal args() As String)
        Dim uiRet As UInt32
        Dim uiRegistro As UInt32
        Dim usItem As UInt16

        If args.Length <> 5 OrElse Not args(0).ToUpper.StartsWith("COM") Then
            Console.WriteLine("Uso: CyteDexEjemplo COMn ZINICIO ZFIN AAAAMMDD AAAAMMDD")
            Return
        End If

        uiRet = Fenvalix.AbrirPuerto(CUShort(Mid(args(0), 4)), CyteDex.CyteDexClass.vBaud_9600)
        If uiRet <> 0 Then
            Console.WriteLine("No se puede abrir el puerto " & args(0))
            Return
        End If

        If Fenvalix.InformacionJornadaFiscal() = 0 Then
            Imprimir("JORNADA FISCAL", Fenvalix.RetornoDatosMemoriaFiscal)
        End If

        If Fenvalix.IniciarLecturaMfRangoCierresZ(CUShort(args(1)), CUShort(args(2))) = 0 Then
            For uiRegistro = 1 To Fenvalix.RetornoIniciarReporte.uiCantidadRegistros
                If Fenvalix.ObtenerDatosLecturaMf() <> 0 Then Exit For
                Imprimir("MEMORIA FISCAL", Fenvalix.RetornoDatosMemoriaFiscal)
            Next
            Fenvalix.FinalizarLecturaMf()
        End If

        If Fenvalix.IniciarLecturaMaRangoFechas(args(3), args(4)) = 0 Then
            For uiRegistro = 1 To Fenvalix.RetornoIniciarReporte.uiCantidadRegistros
                If Fenvalix.ObtenerDatosMaestroMa() <> 0 Then Exit For
                Imprimir("DOCUMENTO", Fenvalix.RetornoDatosMaestroTransacciones)
                For usItem = 1 To Fenvalix.RetornoDatosMaestroTransacciones.usCantidadItems
                    If Fenvalix.ObtenerDatosDetalleMa() <> 0 Then Exit For
                    Imprimir("  ITEM", Fenvalix.RetornoDatosDetalleTransacciones)
                Next
            Next
            Fenvalix.FinalizarLecturaMa()
        End If

        Fenvalix.CerrarPuerto()
    End Sub

End Module
