Option Explicit On

Partial Public Class CyteDexClass

#Region "Estructuras para Retornar comandos de Impresión Fiscal"

    ''' <summary>
    ''' Estructura para la obtencion del estado.
    ''' </summary>
    Public Structure stRetornoObtenerEstado
        ''' <summary>
        ''' Visual Basic lays structure fields out sequentially, so COM clients see them in this
        ''' order. Inserting, removing or reordering fields in any structure here changes the layout
        ''' those clients were built against.
        ''' </summary>
        Public usCodigoRespuesta As UInt16
        Public usEstado As UInt16
        Public sStatusFiscal As String
    End Structure
    ''' <summary>
    ''' Estructura para Caracteristicas de la PC.
    ''' </summary>
    Public Structure stRetornoObtenerCaracteristicasPC
        Public sIdPais As String
        Public usVersionFwH As UInt16
        Public usVersionFwL As UInt16
        Public sMarca As String
        Public sModelo As String
        Public usIdMecanismo As UInt16
        Public uiCapacidadMf As UInt32
        Public uiCapacidadMa As UInt32
        ''' <summary>
        ''' Declared UInt32, so it holds values up to 4294967295 even though the usVersion fields in
        ''' this structure stop at 65535.
        ''' </summary>
        Public usCapacidadRestanteMf As UInt32
        ''' <summary>
        ''' Returned as text, unlike the UInt32 Mf figure above, so callers must parse it before
        ''' comparing the two capacities.
        ''' </summary>
        Public sCapacidadRestanteMa As String
    End Structure
    ''' <summary>
    ''' Estructura para el Retorno de Seriales
    ''' </summary>
    Public Structure stRetornoObtenerDatosSerializacion
        Public sSerialFiscal As String
        Public sSerialPrinter As String
        Public sSerialKit As String
        Public sSerialMf As String
        Public sSerialMa As String
    End Structure
    ''' <summary>
    ''' Estructura de retorno de fecha hora.
    ''' </summary>
    Public Structure stRetornoObtenerFechaHora
        ''' <summary>
        ''' Date and time come back as strings, not DateTime. A default instance holds Nothing in
        ''' both, so check them before parsing.
        ''' </summary>
        Public sFecha As String
        Public shora As String
    End Structure
    ''' <summary>
    ''' Estructura de retorno para datos de la fiscalización.
    ''' </summary>
    Public Structure stRetornoObtenerDatosFiscalizacion
        Public sRazonSocialContribuyente As String
        Public sDireccionFiscalContribuyente As String
        Public sRucContribuyente As String
        Public usDvContribuyente As UInt16
        Public sNombreComercial As String
        Public sRazonSocialDistribuidor As String
        Public sRucDistribuidor As String
        Public usDvDistribuidor As UInt16
        ''' <summary>
        ''' Only four rates are exposed here, while stRetornoSubtotalCF carries five sale and tax
        ''' pairs. The fifth pair has no matching rate field.
        ''' </summary>
        Public usTasa1 As UInt16
        Public usTasa2 As UInt16
        Public usTasa3 As UInt16
        Public usTasa4 As UInt16
    End Structure
    ''' <summary>
    ''' Estructura de retorno encabezado de lineas.
    ''' </summary>
    Public Structure stRetornoObtenerLineas
        Public sLinea As String
    End Structure
    ''' <summary>
    ''' Estructura de Retorno para Estado de Mecanismo
    ''' </summary>
    Public Structure stRetornoObtenerEstadoMecanismo
        Public usEstadoMecanismo As UInt16
    End Structure
    ''' <summary>
    ''' Estructura de Retorno para Comando de Factura.
    ''' </summary>
    Public Structure stRetornoAbrirCF
        ''' <summary>
        ''' A default instance of any of these structures has every number at zero and every string
        ''' Nothing. The numbers alone cannot tell an unfilled result from one that really held
        ''' zeros.
        ''' </summary>
        Public uiNumeroDocumento As UInt32
    End Structure

    ''' <summary>
    ''' Estructura de Retorno para Comando de Items.
    ''' </summary>
    Public Structure stRetornoItemCF
        Public usCantidadItems As UInt16
    End Structure
    ''' <summary>
    ''' Estructura de Subtotal de Retorno en Factura Fiscal.
    ''' </summary>
    Public Structure stRetornoSubtotalCF
        ''' <summary>
        ''' Amounts are unsigned 32-bit, so none can be negative and each tops out at 4294967295.
        ''' </summary>
        Public uiMontoExento As UInt32
        Public uiMontoVenta1 As UInt32
        Public uiMontoImpuesto1 As UInt32
        Public uiMontoVenta2 As UInt32
        Public uiMontoImpuesto2 As UInt32
        Public uiMontoVenta3 As UInt32
        Public uiMontoImpuesto3 As UInt32
        Public uiMontoVenta4 As UInt32
        Public uiMontoImpuesto4 As UInt32
        Public uiMontoVenta5 As UInt32
        Public uiMontoImpuesto5 As UInt32
        Public uiMontoTotal As UInt32
        ''' <summary>
        ''' Declared UInt16 despite the ui prefix, so this count cannot exceed 65535.
        ''' </summary>
        Public uiCantidadItems As UInt16
    End Structure
    ''' <summary>
    ''' Estructura de retorno para descuentos.
    ''' </summary>
    Public Structure stRetornoDescuentoCF
        Public uiSubtotalParcial As UInt32
    End Structure
    ''' <summary>
    ''' Estructura de retorno de pago
    ''' </summary>
    Public Structure stRetornoPagoCF
        Public uiMontoPorPagar As UInt32
        Public uiMontoCambio As UInt32
    End Structure
    ''' <summary>
    ''' Estructura de retorno para cerrar comprobante fiscal
    ''' </summary>
    Public Structure stRetornoCerrarCF
        Public uiNumeroDocumento As UInt32
        Public uiMontoTotal As UInt32
    End Structure
    ''' <summary>
    ''' Estructura de retorno para datos maestros de transacciones.
    ''' </summary>
    Public Structure stRetornoDatosMaestroTransacciones
        Public usTipoDocumento As UInt16
        Public uiNumeroDocumento As UInt32
        Public sFechaDocumento As String
        Public sHoraDocumento As String
        Public sRucComprador As String
        Public usDvComprador As UInt16
        Public sNombreComprador As String
        Public uiMontoExento As UInt32
        ''' <summary>
        ''' Four sale and tax pairs here against five in stRetornoSubtotalCF. A fifth-rate subtotal
        ''' has no slot in this record.
        ''' </summary>
        Public uiMontoVenta1 As UInt32
        Public uiMontoImpuesto1 As UInt32
        Public uiMontoVenta2 As UInt32
        Public uiMontoImpuesto2 As UInt32
        Public uiMontoVenta3 As UInt32
        Public uiMontoImpuesto3 As UInt32
        Public uiMontoVenta4 As UInt32
        Public uiMontoImpuesto4 As UInt32
        Public uiMontoDescuento As UInt32
        Public usCantidadItems As UInt16
        Public bIndicadorAnulacion As Byte
        Public uiNumeroDocumentoReferencia As UInt32
        Public sSerialReferencia As String
    End Structure
    ''' <summary>
    ''' Estructura de retorno para datos detalle de transacciones
    ''' </summary>
    Public Structure stRetornoDatosDetalleTransacciones
        Public usTipo As UInt16
        Public sCodigo As String
        Public uiCantidad As UInt32
        Public sDescripcion As String
        Public uiPrecio As UInt32
        Public bTipoImpuesto As Byte
    End Structure
    ''' <summary>
    ''' Estructura de retorno para cerrar comprobante no fiscal
    ''' </summary>
    Public Structure stRetornoCerrarCNF
        Public uiNumeroDocumento As UInt32
    End Structure
    ''' <summary>
    ''' Estructura de retorno para reporte Z
    ''' </summary>
    Public Structure stRetornoReporteZ
        Public uiNumeroReporte As UInt32
    End Structure
    ''' <summary>
    ''' Estructura de retorno para lectura MICR
    ''' </summary>
    Public Structure stRetornoLecturaMICR
        Public sDatos As String
    End Structure
    ''' <summary>
    ''' Estructura de retorno para datos de la memoria fiscal
    ''' </summary>
    Public Structure stRetornoDatosMemoriaFiscal
        ''' <summary>
        ''' UInt16, so report numbers above 65535 cannot be stored here, while
        ''' stRetornoReporteZ.uiNumeroReporte is UInt32.
        ''' </summary>
        Public usNumeroZ As UInt16
        Public sFechaZ As String
        Public sHoraZ As String
        Public sFechaInicioZ As String
        Public sHoraInicioZ As String
        Public uiMontoExentoFacturas As UInt32
        Public uiMontoFacturas1 As UInt32
        Public uiMontoImpuestoFacturas1 As UInt32
        Public uiMontoFacturas2 As UInt32
        Public uiMontoImpuestoFacturas2 As UInt32
        Public uiMontoFacturas3 As UInt32
        Public uiMontoImpuestoFacturas3 As UInt32
        Public uiMontoFacturas4 As UInt32
        Public uiMontoImpuestoFacturas4 As UInt32
        Public uiMontoExentoNotasCredito As UInt32
        Public uiMontoNotasCredito1 As UInt32
        Public uiMontoImpuestoNotasCredito1 As UInt32
        Public uiMontoNotasCredito2 As UInt32
        Public uiMontoImpuestoNotasCredito2 As UInt32
        Public uiMontoNotasCredito3 As UInt32
        Public uiMontoImpuestoNotasCredito3 As UInt32
        Public uiMontoNotasCredito4 As UInt32
        Public uiMontoImpuestoNotasCredito4 As UInt32
        Public uiMontoExentoNotasDebito As UInt32
        Public uiMontoNotasDebito1 As UInt32
        Public uiMontoImpuestoNotasDebito1 As UInt32
        Public uiMontoNotasDebito2 As UInt32
        Public uiMontoImpuestoNotasDebito2 As UInt32
        Public uiMontoNotasDebito3 As UInt32
        Public uiMontoImpuestoNotasDebito3 As UInt32
        Public uiMontoNotasDebito4 As UInt32
        Public uiMontoImpuestoNotasDebito4 As UInt32
        ''' <summary>
        ''' The counts and totals from here on are UInt32, wider than the UInt16 usNumeroZ above.
        ''' </summary>
        Public uiCantidadDescuentos As UInt32
        Public uiMontoDescuentos As UInt32
        Public uiNumeroFacturaInicial As UInt32
        Public uiNumeroFacturaFinal As UInt32
        Public uiCantidadDocumentosAnulados As UInt32
        Public uiCantidadNotasCredito As UInt32
        Public uiCantidadNotasDebito As UInt32
        Public uiCantidadNoFiscales As UInt32
        Public uiUltimaNotaCredito As UInt32
        Public uiUltimaNotaDebito As UInt32
    End Structure
    ''' <summary>
    ''' Estructura de retorno al iniciar reporte
    ''' </summary>
    Public Structure stRetornoIniciarReporte
        Public uiCantidadRegistros As UInt32
    End Structure

    ''' <summary>
    ''' Estructura de retorno para configurar fuente.
    ''' </summary>
    Public Structure stRetornoConfigFuente
        Public bFuente As Byte
        Public bAnchoCarro As Byte
    End Structure

    ''' <summary>
    ''' Estructura de retorno para configurar formato.
    ''' </summary>
    Public Structure stRetornoConfigFormato
        ''' <summary>
        ''' Only position distinguishes these twenty-six bytes, so keep their count and order
        ''' unchanged.
        ''' </summary>
        Public bParam1 As Byte
        Public bParam2 As Byte
        Public bParam3 As Byte
        Public bParam4 As Byte
        Public bParam5 As Byte
        Public bParam6 As Byte
        Public bParam7 As Byte
        Public bParam8 As Byte
        Public bParam9 As Byte
        Public bParam10 As Byte
        Public bParam11 As Byte
        Public bParam12 As Byte
        Public bParam13 As Byte
        Public bParam14 As Byte
        Public bParam15 As Byte
        Public bParam16 As Byte
        Public bParam17 As Byte
        Public bParam18 As Byte
        Public bParam19 As Byte
        Public bParam20 As Byte
        Public bParam21 As Byte
        Public bParam22 As Byte
        Public bParam23 As Byte
        Public bParam24 As Byte
        Public bParam25 As Byte
        Public bParam26 As Byte
    End Structure
#End Region


End Class
