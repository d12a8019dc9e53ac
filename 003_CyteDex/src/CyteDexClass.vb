' Wraps a native fiscal printer library as a COM-creatable class. Each public method turns one
' printer operation into a message of text fields, sends it over the serial link and, for queries,
' parses the reply. Every exchange runs in the same order: PurgeMessage clears the pending
' message, AddMessageField appends a one-character command and then its parameters,
' SendSerialMessage transmits, GetCommunicationState is polled until it stops reporting BUSY, and
' GetLastCommError gives the outcome. Query methods then read numbered reply fields with
' GetMessageField into private result fields, which the Retorno properties expose. Those result
' fields are shared state: each query overwrites only its own, and all of them keep earlier values
' when an exchange fails.
Option Strict On

Imports System.Runtime.InteropServices

<ComClass(CyteDexClass.ClassId, CyteDexClass.InterfaceId, CyteDexClass.EventsId)> _
Partial Public Class CyteDexClass

#Region "COM GUIDs"

    ''' <summary>
    ''' The ComClass attribute uses these three GUIDs as the COM identity of the class, its
    ''' interface and its events interface. Changing any of them means clients registered against
    ''' the old values can no longer find or bind to the class.
    ''' </summary>
    Public Const ClassId As String = "3ad43223-f098-4efa-9a54-43b32faf7af3"
    Public Const InterfaceId As String = "424d61ea-62de-4e83-b436-b5dac05648c8"
    Public Const EventsId As String = "c3ad4646-eb5e-44f2-8e6e-13ebfe7cd22b"

#End Region

#Region "==== Constantes ===="

    ''' <summary>
    ''' GetVersion joins these in the order name, high part, low part, country code. Editing them
    ''' changes only the prefix of the reported string; the part after the space still comes from
    ''' the native library.
    ''' </summary>
    Private Const CLASS_VERSION_H As String = "1"
    Private Const CLASS_VERSION_L As String = "05"
    Private Const CLASS_NAME As String = "CYTEDEX.DLL"
    Private Const CLASS_COUNTRY_CODE As String = "591"

    ''' <summary>
    ''' Compared with the value GetLastCommError returns. A method that gets any other value skips
    ''' its reply parsing and returns that value to the caller unchanged.
    ''' </summary>
    Private Const SUCCESS As UInt32 = &H0
    ''' <summary>
    ''' GetCommunicationState returns this value while an exchange is under way. The polling loops
    ''' keep calling it and exit only once the state changes.
    ''' </summary>
    Private Const BUSY As UInt32 = &H2

#End Region

#Region "==== Enumeraciones ===="

    'Atributos de texto
    Public Const vNinguno As Byte = 0
    ''' <summary>
    ''' The attribute values 4 through 128 each occupy a different single bit, so combining two with
    ''' Or keeps both. For example, vNegrita Or vDobleAlto = 12. vNinguno is zero and adds no bit.
    ''' </summary>
    Public Const vNegrita As Byte = 4
    Public Const vDobleAlto As Byte = 8
    Public Const vDobleAncho As Byte = 16
    Public Const vSubrayado As Byte = 32
    Public Const vReducido As Byte = 64
    Public Const vCodigoBarra As Byte = 128

    'Velocidades del puerto
    Public Const vBaud_9600 As UInt32 = 9600
    ''' <summary>
    ''' The baud constants are the literal bit rates. AbrirPuerto passes them unchanged as
    ''' dwBaudRate to OpenSerialPort.
    ''' </summary>
    Public Const vBaud_19200 As UInt32 = 19200
    Public Const vBaud_38400 As UInt32 = 38400
    Public Const vBaud_57600 As UInt32 = 57600
    Public Const vBaud_115200 As UInt32 = 115200

    'Lineas de encabezado y cola
    Public Const vLinea_1 As UInt16 = 1
    ''' <summary>
    ''' ConfigurarLinea and ObtenerLinea send line numbers as decimal text, so vLinea_3 goes out as
    ''' the one-character field "3" with length 1.
    ''' </summary>
    Public Const vLinea_2 As UInt16 = 2
    Public Const vLinea_3 As UInt16 = 3
    Public Const vLinea_4 As UInt16 = 4
    Public Const vLinea_5 As UInt16 = 5
    Public Const vLinea_6 As UInt16 = 6

    'Cajones de dinero
    Public Const vCajon_1 As Byte = 0
    ''' <summary>
    ''' Drawer numbers start at zero: vCajon_2 is 1, and AbrirCajonDinero sends it as the field "1".
    ''' </summary>
    Public Const vCajon_2 As Byte = 1

    'Estaciones
    Public Const vEstacion_Slip As UInt16 = 0
    Public Const vEstacion_Validation As UInt16 = 1

    'Rotacion
    Public Const vRotacion_0 As UInt16 = 0
    ''' <summary>
    ''' Rotation codes do not rise with the angle. Zero degrees is code 0, 270 degrees is code 1,
    ''' 180 is code 2 and 90 is code 3.
    ''' </summary>
    Public Const vRotacion_270 As UInt16 = 1
    Public Const vRotacion_180 As UInt16 = 2
    Public Const vRotacion_90 As UInt16 = 3

    'Formatos MICR
    Public Const vMICR_E13B As Byte = 0
    Public Const vMICR_CMC7 As Byte = 1

    'Tipos de comprobante fiscal
    Public Const vTipoAbrirCF_Factura As Byte = 0
    ''' <summary>
    ''' Document, item, tax, subtotal, discount and payment codes are each numbered from zero within
    ''' their own group, so equal numbers in different groups have different meanings.
    ''' </summary>
    Public Const vTipoAbrirCF_NotaCredito As Byte = 1
    Public Const vTipoAbrirCF_NotaDebito As Byte = 2

    'Tipos de item
    Public Const vTipoItem_Venta As Byte = 0
    Public Const vTipoItem_Anulacion As Byte = 1
    Public Const vTipoItem_Descuento As Byte = 2
    Public Const vTipoItem_Recargo As Byte = 3
    Public Const vTipoItem_Devolucion As Byte = 4
    Public Const vTipoItem_AnulacionDevolucion As Byte = 5

    'Tipos de impuesto
    Public Const vTipoImpuesto_Exento As Byte = 0
    Public Const vTipoImpuesto_1 As Byte = 1
    Public Const vTipoImpuesto_2 As Byte = 2
    Public Const vTipoImpuesto_3 As Byte = 3
    Public Const vTipoImpuesto_4 As Byte = 4
    Public Const vTipoImpuesto_5 As Byte = 5

    'Modos de subtotal
    Public Const vModoSubtotal_Parcial As Byte = 0
    Public Const vModoSubtotal_Definitivo As Byte = 1

    'Tipos de descuento
    Public Const vTipoDescuento_Descuento As Byte = 0
    Public Const vTipoDescuento_Recargo As Byte = 1

    'Tipos de pago
    Public Const vTipoPago_AnulacionPago As Byte = 0
    Public Const vTipoPago_Pago As Byte = 1

    'Formas de pago
    Public Const vFormaPago_Efectivo As UInt16 = 0
    ''' <summary>
    ''' Payment forms run from 0 to 9 as UInt16. The three generic forms at the end take codes 7, 8
    ''' and 9.
    ''' </summary>
    Public Const vFormaPago_TarjetaDebito As UInt16 = 1
    Public Const vFormaPago_TarjetaCredito As UInt16 = 2
    Public Const vFormaPago_Cheque As UInt16 = 3
    Public Const vFormaPago_Bonos As UInt16 = 4
    Public Const vFormaPago_Clubes As UInt16 = 5
    Public Const vFormaPago_Certificados As UInt16 = 6
    Public Const vFormaPago_Otros1 As UInt16 = 7
    Public Const vFormaPago_Otros2 As UInt16 = 8
    Public Const vFormaPago_Otros3 As UInt16 = 9

    'Modos de reporte
    Public Const vModoReporte_Meses As Byte = 0
    Public Const vModoReporte_Dias As Byte = 1
    Public Const vModoReporte_CierresZ As Byte = 2

    'Modos de reimpresion
    Public Const vModoReimpresion_No As Byte = 0
    Public Const vModoReimpresion_Si As Byte = 1

#End Region

#Region "== Tipos de Retorno =="


    ''' <summary>
    ''' Each Retorno property returns the private field filled by the matching query method. Nothing
    ''' resets these fields. Before the first call they hold default values, and after a failed
    ''' exchange they still show the data from the last successful one.
    ''' </summary>
    Private pRetornoObtenerEstado As stRetornoObtenerEstado
    Public ReadOnly Property RetornoObtenerEstado() As stRetornoObtenerEstado
        Get
            Return pRetornoObtenerEstado
        End Get
    End Property

    Private pRetornoObtenerCaracteristicasPC As stRetornoObtenerCaracteristicasPC
    Public ReadOnly Property RetornoObtenerCaracteristicasPC() As stRetornoObtenerCaracteristicasPC
        Get
            Return pRetornoObtenerCaracteristicasPC
        End Get
    End Property

    Private pRetornoObtenerDatosSerializacion As stRetornoObtenerDatosSerializacion
    Public ReadOnly Property RetornoObtenerDatosSerializacion() As stRetornoObtenerDatosSerializacion
        Get
            Return pRetornoObtenerDatosSerializacion
        End Get
    End Property

    Private pRetornoObtenerFechaHora As stRetornoObtenerFechaHora
    Public ReadOnly Property RetornoObtenerFechaHora() As stRetornoObtenerFechaHora
        Get
            Return pRetornoObtenerFechaHora
        End Get
    End Property

    Private pRetornoObtenerDatosFiscalizacion As stRetornoObtenerDatosFiscalizacion
    Public ReadOnly Property RetornoObtenerDatosFiscalizacion() As stRetornoObtenerDatosFiscalizacion
        Get
            Return pRetornoObtenerDatosFiscalizacion
        End Get
    End Property

    Private pRetornoObtenerLineasEncabezado As stRetornoObtenerLineas
    Public ReadOnly Property RetornoObtenerLineasEncabezado() As stRetornoObtenerLineas
        Get
            Return pRetornoObtenerLineasEncabezado
        End Get
    End Property

    Private pRetornoObtenerLineasCola As stRetornoObtenerLineas
    Public ReadOnly Property RetornoObtenerLineasCola() As stRetornoObtenerLineas
        Get
            Return pRetornoObtenerLineasCola
        End Get
    End Property

    Private pRetornoObtenerEstadoMecanismo As stRetornoObtenerEstadoMecanismo
    Public ReadOnly Property RetornoObtenerEstadoMecanismo() As stRetornoObtenerEstadoMecanismo
        Get
            Return pRetornoObtenerEstadoMecanismo
        End Get
    End Property

    Private pRetornoAbrirCF As stRetornoAbrirCF
    Public ReadOnly Property RetornoAbrirCF() As stRetornoAbrirCF
        Get
            Return pRetornoAbrirCF
        End Get
    End Property

    Private pRetornoItemCF As stRetornoItemCF
    Public ReadOnly Property RetornoItemCF() As stRetornoItemCF
        Get
            Return pRetornoItemCF
        End Get
    End Property

    Private pRetornoSubtotalCF As stRetornoSubtotalCF
    Public ReadOnly Property RetornoSubtotalCF() As stRetornoSubtotalCF
        Get
            Return pRetornoSubtotalCF
        End Get
    End Property

    Private pRetornoDescuentoCF As stRetornoDescuentoCF
    Public ReadOnly Property RetornoDescuentoCF() As stRetornoDescuentoCF
        Get
            Return pRetornoDescuentoCF
        End Get
    End Property

    Private pRetornoPagoCF As stRetornoPagoCF
    Public ReadOnly Property RetornoPagoCF() As stRetornoPagoCF
        Get
            Return pRetornoPagoCF
        End Get
    End Property

    Private pRetornoCerrarCF As stRetornoCerrarCF
    Public ReadOnly Property RetornoCerrarCF() As stRetornoCerrarCF
        Get
            Return pRetornoCerrarCF
        End Get
    End Property

    Private pRetornoDatosMaestroTransacciones As stRetornoDatosMaestroTransacciones
    Public ReadOnly Property RetornoDatosMaestroTransacciones() As stRetornoDatosMaestroTransacciones
        Get
            Return pRetornoDatosMaestroTransacciones
        End Get
    End Property

    Private pRetornoDatosDetalleTransacciones As stRetornoDatosDetalleTransacciones
    Public ReadOnly Property RetornoDatosDetalleTransacciones() As stRetornoDatosDetalleTransacciones
        Get
            Return pRetornoDatosDetalleTransacciones
        End Get
    End Property

    Private pRetornoCerrarCNF As stRetornoCerrarCNF
    Public ReadOnly Property RetornoCerrarCNF() As stRetornoCerrarCNF
        Get
            Return pRetornoCerrarCNF
        End Get
    End Property

    Private pRetornoReporteZ As stRetornoReporteZ
    Public ReadOnly Property RetornoReporteZ() As stRetornoReporteZ
        Get
            Return pRetornoReporteZ
        End Get
    End Property

    Private pRetornoLecturaMICR As stRetornoLecturaMICR
    Public ReadOnly Property RetornoLecturaMICR() As stRetornoLecturaMICR
        Get
            Return pRetornoLecturaMICR
        End Get
    End Property

    Private pRetornoDatosMemoriaFiscal As stRetornoDatosMemoriaFiscal
    Public ReadOnly Property RetornoDatosMemoriaFiscal() As stRetornoDatosMemoriaFiscal
        Get
            Return pRetornoDatosMemoriaFiscal
        End Get
    End Property

    Private pRetornoIniciarReporte As stRetornoIniciarReporte
    Public ReadOnly Property RetornoIniciarReporte() As stRetornoIniciarReporte
        Get
            Return pRetornoIniciarReporte
        End Get
    End Property

    Private pRetornoConfigFuente As stRetornoConfigFuente
    Public ReadOnly Property RetornoConfigFuente() As stRetornoConfigFuente
        Get
            Return pRetornoConfigFuente
        End Get
    End Property

    Private pRetornoConfigFormato As stRetornoConfigFormato
    Public ReadOnly Property RetornoConfigFormato() As stRetornoConfigFormato
        Get
            Return pRetornoConfigFormato
        End Get
    End Property


#End Region

#Region "==== Constructor ===="

    ' Una clase COM creable debe tener un Public Sub New() sin parametros
    Public Sub New()
        ' COM activation needs a public parameterless constructor. It does no setup, so a new
        ' instance starts with every result field at its default.
        MyBase.New()
    End Sub

#End Region

#Region "==== Metodos Privados ===="

    ''' <summary>
    ''' With VBByRefStr, the native function gets a writable buffer, and its contents are copied
    ''' back into the variable after the call. Callers therefore size the string beforehand with
    ''' Space.
    ''' </summary>
    <DllImport("fenvalix2fpi.dll", _
                   CharSet:=CharSet.Ansi, _
                   ExactSpelling:=True, _
                   EntryPoint:="GetApiVersion", _
                   SetLastError:=True)> _
    Private Shared Sub GetApiVersion( _
                   <MarshalAs(UnmanagedType.VBByRefStr)> _
                   ByRef szVersion As String)
    End Sub

    ''' <summary>
    ''' The port number and bit rate are passed by value. The returned code reaches the caller only
    ''' through AbrirPuerto, which passes it on unchanged.
    ''' </summary>
    <DllImport("fenvalix2fpi.dll", _
                    EntryPoint:="OpenSerialPort", _
                    ExactSpelling:=True, _
                    CharSet:=CharSet.Ansi, _
                    SetLastError:=True)> _
    Private Shared Function OpenSerialPort(ByVal wSerialPort As UInt16, ByVal dwBaudRate As UInt32) As UInt32
    End Function

    <DllImport("fenvalix2fpi.dll", _
                    EntryPoint:="CloseSerialPort", _
                    ExactSpelling:=True, _
                    CharSet:=CharSet.Ansi, _
                    SetLastError:=True)> _
    Private Shared Function CloseSerialPort() As UInt32
    End Function

    ''' <summary>
    ''' The length is given explicitly rather than taken from the string. Callers pass Len of the
    ''' text or a fixed width, as ConfigurarDatosFiscalizacion does with 2 and 4.
    ''' </summary>
    <DllImport("fenvalix2fpi.dll", _
                    EntryPoint:="AddMessageField", _
                    ExactSpelling:=True, _
                    CharSet:=CharSet.Ansi, _
                    SetLastError:=True)> _
    Private Shared Function AddMessageField( _
                    <MarshalAs(UnmanagedType.VBByRefStr)> _
                    ByRef szField As String, _
                    ByVal lFieldLength As UInt32 _
                    ) As UInt32
    End Function

    ''' <summary>
    ''' Each command calls this before adding its first field, so every message starts with its own
    ''' command character.
    ''' </summary>
    <DllImport("fenvalix2fpi.dll", _
                    EntryPoint:="PurgeMessage", _
                    ExactSpelling:=True, _
                    CharSet:=CharSet.Ansi, _
                    SetLastError:=True)> _
    Private Shared Sub PurgeMessage()
    End Sub

    ''' <summary>
    ''' Polled in a tight loop after every send. While it returns BUSY, the calling thread spins
    ''' with no wait between calls.
    ''' </summary>
    <DllImport("fenvalix2fpi.dll", _
                    EntryPoint:="GetCommunicationState", _
                    ExactSpelling:=True, _
                    CharSet:=CharSet.Ansi, _
                    SetLastError:=True)> _
    Private Shared Function GetCommunicationState() As UInt32
    End Function

    ''' <summary>
    ''' Read once polling ends. Its value decides whether the reply fields are parsed, and the
    ''' command methods return it or SUCCESS.
    ''' </summary>
    <DllImport("fenvalix2fpi.dll", _
                    EntryPoint:="GetLastCommError", _
                    ExactSpelling:=True, _
                    CharSet:=CharSet.Ansi, _
                    SetLastError:=True)> _
    Private Shared Function GetLastCommError() As UInt32
    End Function

    ''' <summary>
    ''' No caller in this class checks this return code. The outcome is read afterwards through
    ''' GetCommunicationState and GetLastCommError.
    ''' </summary>
    <DllImport("fenvalix2fpi.dll", _
                    EntryPoint:="SendSerialMessage", _
                    ExactSpelling:=True, _
                    CharSet:=CharSet.Ansi, _
                    SetLastError:=True)> _
    Private Shared Function SendSerialMessage() As UInt32
    End Function

    ''' <summary>
    ''' Copies reply field lAnswerField, counted from 1, into szField and sets lFieldLength. Callers
    ''' keep only the first lFieldLength characters of their space-filled buffer.
    ''' </summary>
    <DllImport("fenvalix2fpi.dll", _
                    EntryPoint:="GetMessageField", _
                    ExactSpelling:=True, _
                    CharSet:=CharSet.Ansi, _
                    SetLastError:=True)> _
    Private Shared Function GetMessageField( _
                    <MarshalAs(UnmanagedType.VBByRefStr)> _
                    ByRef szField As String, _
                    ByRef lFieldLength As UInt32, _
                    ByVal lAnswerField As UInt32 _
                    ) As UInt32
    End Function

    '=================================================
    '== Verificar Version de .NET Framework del Sistema
    '=================================================
    <DllImport("fenvalix2fpi.dll", _
                    EntryPoint:="CheckRegistryKeyExistance", _
                    ExactSpelling:=True, _
                    CharSet:=CharSet.Ansi, _
                    SetLastError:=True)> _
    Private Shared Function CheckRegistryKeyExistance( _
                    <MarshalAs(UnmanagedType.VBByRefStr)> _
                    ByRef szVersion As String _
                    ) As Boolean
    End Function

#End Region

#Region "==== Metodos Publicos ===="


#Region " Obtener informacion "

    Public Sub GetVersion(ByRef sVersion As String)

        '-----------------------------------
        'Obtener Version de API de FENVALIX2 
        'desde el firmware de la api
        '-----------------------------------

        Dim sVersionApi As String

        ' The native call writes into this buffer, so it needs its room before the call. RTrim
        ' afterwards drops the trailing padding, which leaves one space between the class version
        ' and the native version.
        sVersionApi = Space(100)

        Call GetApiVersion(sVersionApi)

        sVersionApi = RTrim(sVersionApi)

        ' The result is "CYTEDEX.DLL v1.05.591 " followed by the version reported by the native
        ' library.
        sVersion = CLASS_NAME & " v" & CLASS_VERSION_H & "." & CLASS_VERSION_L & "." & CLASS_COUNTRY_CODE _
                            & " " & sVersionApi

    End Sub

    ''' <summary>
    ''' Returns the native Boolean as it is. sVersion is passed ByRef with VBByRefStr, so whatever
    ''' the native side writes into it reaches the caller.
    ''' </summary>
    Public Function VersionNetFrameWork(ByRef sVersion As String) As Boolean
        If CheckRegistryKeyExistance(sVersion) Then
            Return True
        End If
        Return False
    End Function

#End Region

    Public Function AbrirPuerto(ByVal wPort As UInt16, ByVal dwBaud As UInt32) As UInt32

        ' Pure pass-through: no message is built and no result field changes, and the native
        ' return code is the result.
        AbrirPuerto = OpenSerialPort(wPort, dwBaud)

    End Function

    Public Function CerrarPuerto() As UInt32

        CerrarPuerto = CloseSerialPort()

    End Function

    ''' <summary>
    ''' Sends the command " " (a single space) with no parameters and reads three reply fields:
    ''' response code, state and fiscal status text. The command characters in this class are
    ''' consecutive ASCII codes, from space for this query up to "/" for the drawer.
    ''' </summary>
    Public Function ObtenerEstado() As UInt32

        Dim lRet As UInt32
        Dim lFieldLength As UInt32
        Dim sAnswer As String
        Dim sData As String = " "
        Dim pError As Exception

        '----------------------------------------------------

        PurgeMessage()

        lRet = AddMessageField(sData, 1)

        SendSerialMessage()

        ' Blocks until the exchange leaves BUSY, so the method does not return while the printer
        ' is still answering.
        Do
            lRet = GetCommunicationState()
        Loop While (lRet = BUSY)

        lRet = GetLastCommError()

        ' On failure no result field is touched and the error code is returned, so
        ' RetornoObtenerEstado keeps the previous call's values.
        If lRet = SUCCESS Then

            ' The same 20-character buffer is reused for all three fields. Mid keeps only the
            ' first lFieldLength characters, so anything left from an earlier, longer field is cut
            ' off.
            sAnswer = Space(20)
            lRet = GetMessageField(sAnswer, lFieldLength, 1)

            ' An empty reply field leaves usCodigoRespuesta at its old value rather than setting
            ' it to zero.
            If lFieldLength > 0 Then
                Try
                    ' Converted through CShort first, so "0042" gives 42. Text that is not a
                    ' number, is negative, or is above 32767 throws, and the catch stores 0
                    ' instead.
                    pRetornoObtenerEstado.usCodigoRespuesta = CUShort(CShort(Mid(sAnswer, 1, CInt(lFieldLength))))
                Catch pError
                    pRetornoObtenerEstado.usCodigoRespuesta = 0
                End Try
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 2)

            If lFieldLength > 0 Then
                Try
                    pRetornoObtenerEstado.usEstado = CUShort(CShort(Mid(sAnswer, 1, CInt(lFieldLength))))
                Catch pError
                    pRetornoObtenerEstado.usEstado = 0
                End Try
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 3)

            If lFieldLength > 0 Then
                ' The fiscal status is kept as raw text, with no parsing.
                pRetornoObtenerEstado.sStatusFiscal = Mid(sAnswer, 1, CInt(lFieldLength))
            End If

            ' Resets the result to SUCCESS after the field reads. The caller's result therefore
            ' reflects only the communication outcome, not the return codes of GetMessageField.
            lRet = SUCCESS
        End If

        Return lRet

    End Function


    ''' <summary>
    ''' Command "!" with no parameters. Its reply carries ten fields in a fixed order, read one by
    ''' one by index, and each field updates only its own member of RetornoObtenerCaracteristicasPC,
    ''' and only when the field has content.
    ''' </summary>
    Public Function ObtenerCaracteristicasPc() As UInt32

        Dim lRet As UInt32
        Dim lFieldLength As UInt32
        Dim sAnswer As String
        Dim sData As String = "!"
        Dim pError As Exception

        '------------------------------------------------------

        PurgeMessage()

        lRet = AddMessageField(sData, 1)

        SendSerialMessage()

        Do
            lRet = GetCommunicationState()
        Loop While (lRet = BUSY)

        lRet = GetLastCommError()

        If lRet = SUCCESS Then

            sAnswer = Space(20)

            lRet = GetMessageField(sAnswer, lFieldLength, 1)

            If lFieldLength > 0 Then
                pRetornoObtenerCaracteristicasPC.sIdPais = Mid(sAnswer, 1, CInt(lFieldLength))
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 2)

            If lFieldLength > 0 Then
                Try
                    pRetornoObtenerCaracteristicasPC.usVersionFwH = CUShort(CShort(Mid(sAnswer, 1, CInt(lFieldLength))))
                Catch pError
                    pRetornoObtenerCaracteristicasPC.usVersionFwH = 0
                End Try
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 3)

            If lFieldLength > 0 Then
                Try
                    pRetornoObtenerCaracteristicasPC.usVersionFwL = CUShort(CShort(Mid(sAnswer, 1, CInt(lFieldLength))))
                Catch pError
                    pRetornoObtenerCaracteristicasPC.usVersionFwL = 0
                End Try
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 4)

            If lFieldLength > 0 Then
                pRetornoObtenerCaracteristicasPC.sMarca = Mid(sAnswer, 1, CInt(lFieldLength))
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 5)

            If lFieldLength > 0 Then
                pRetornoObtenerCaracteristicasPC.sModelo = Mid(sAnswer, 1, CInt(lFieldLength))
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 6)

            If lFieldLength > 0 Then
                Try
                    pRetornoObtenerCaracteristicasPC.usIdMecanismo = CUShort(CShort(Mid(sAnswer, 1, CInt(lFieldLength))))
                Catch pError
                    pRetornoObtenerCaracteristicasPC.usIdMecanismo = 0
                End Try
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 7)

            If lFieldLength > 0 Then
                Try
                    ' CInt followed by CUInt accepts 0 to 2147483647. A negative value makes CUInt
                    ' throw and the catch stores 0, as it does for non-numeric text.
                    pRetornoObtenerCaracteristicasPC.uiCapacidadMf = CUInt(CInt(Mid(sAnswer, 1, CInt(lFieldLength))))
                Catch pError
                    pRetornoObtenerCaracteristicasPC.uiCapacidadMf = 0
                End Try
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 8)

            If lFieldLength > 0 Then
                Try
                    pRetornoObtenerCaracteristicasPC.uiCapacidadMa = CUInt(CInt(Mid(sAnswer, 1, CInt(lFieldLength))))
                Catch pError
                    pRetornoObtenerCaracteristicasPC.uiCapacidadMa = 0
                End Try
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 9)

            If lFieldLength > 0 Then
                Try
                    ' This member is converted through CShort, so text above 32767 throws and
                    ' stores 0 even though the result is then widened with CUInt.
                    pRetornoObtenerCaracteristicasPC.usCapacidadRestanteMf = CUInt(CShort(Mid(sAnswer, 1, CInt(lFieldLength))))
                Catch pError
                    pRetornoObtenerCaracteristicasPC.usCapacidadRestanteMf = 0
                End Try
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 10)

            If lFieldLength > 0 Then
                Try
                    ' Kept as raw text, unlike usCapacidadRestanteMf, which is converted to a
                    ' number.
                    pRetornoObtenerCaracteristicasPC.sCapacidadRestanteMa = Mid(sAnswer, 1, CInt(lFieldLength))
                Catch pError
                    pRetornoObtenerCaracteristicasPC.sCapacidadRestanteMa = ""
                End Try
            End If

            lRet = SUCCESS
        End If

        Return lRet

    End Function

    ''' <summary>
    ''' The command is a single double-quote character. The five serial fields are assigned without
    ''' checking lFieldLength, and Mid with length 0 gives an empty string. An empty reply field
    ''' therefore clears the stored serial instead of keeping the old one.
    ''' </summary>
    Public Function ObtenerDatosSerializacion() As UInt32

        Dim lRet As UInt32
        Dim lFieldLength As UInt32
        Dim sAnswer As String
        Dim sData As String = """"

        '----------------------------------------------

        PurgeMessage()

        lRet = AddMessageField(sData, 1)

        SendSerialMessage()

        Do
            lRet = GetCommunicationState()
        Loop While (lRet = BUSY)

        lRet = GetLastCommError()

        If lRet = SUCCESS Then

            sAnswer = Space(20)

            lRet = GetMessageField(sAnswer, lFieldLength, 1)
            pRetornoObtenerDatosSerializacion.sSerialFiscal = Mid(sAnswer, 1, CInt(lFieldLength))

            lRet = GetMessageField(sAnswer, lFieldLength, 2)
            pRetornoObtenerDatosSerializacion.sSerialPrinter = Mid(sAnswer, 1, CInt(lFieldLength))

            lRet = GetMessageField(sAnswer, lFieldLength, 3)
            pRetornoObtenerDatosSerializacion.sSerialKit = Mid(sAnswer, 1, CInt(lFieldLength))

            lRet = GetMessageField(sAnswer, lFieldLength, 4)
            pRetornoObtenerDatosSerializacion.sSerialMf = Mid(sAnswer, 1, CInt(lFieldLength))

            lRet = GetMessageField(sAnswer, lFieldLength, 5)
            pRetornoObtenerDatosSerializacion.sSerialMa = Mid(sAnswer, 1, CInt(lFieldLength))

            lRet = SUCCESS
        End If

        Return lRet

    End Function

    ''' <summary>
    ''' Sends "#" followed by the date and time strings exactly as given, each with its own Len as
    ''' the field length. No format check is made here, so the caller supplies the layout the
    ''' printer expects. Reads no reply and returns the GetLastCommError code.
    ''' </summary>
    Public Function ConfigurarFechaHora(ByVal sFecha As String, ByVal sHora As String) As UInt32
        Dim lRet As UInt32
        Dim sField As String

        'Comando

        PurgeMessage()
        sField = "#"
        lRet = AddMessageField(sField, 1)

        'Fecha
        lRet = AddMessageField(sFecha, CUInt(Len(sFecha)))

        'Hora
        lRet = AddMessageField(sHora, CUInt(Len(sHora)))

        'Enviar mensaje
        SendSerialMessage()
        Do
            lRet = GetCommunicationState()
        Loop While (lRet = BUSY)

        Return GetLastCommError()
    End Function

    ''' <summary>
    ''' Command "$" with no parameters. Fields 1 and 2 of the reply become sFecha and shora as raw
    ''' text, and each is cleared to an empty string when its field is empty.
    ''' </summary>
    Public Function ObtenerFechaHora() As UInt32

        Dim lRet As UInt32
        Dim lFieldLength As UInt32
        Dim sAnswer As String
        Dim sData As String = "$"


        '-------------------------------
        PurgeMessage()
        lRet = AddMessageField(sData, 1)

        'Enviar mensaje con respuesta
        SendSerialMessage()

        Do
            lRet = GetCommunicationState()
        Loop While (lRet = BUSY)

        lRet = GetLastCommError()

        If lRet = SUCCESS Then

            sAnswer = Space(20)

            lRet = GetMessageField(sAnswer, lFieldLength, 1)
            pRetornoObtenerFechaHora.sFecha = Mid(sAnswer, 1, CInt(lFieldLength))

            lRet = GetMessageField(sAnswer, lFieldLength, 2)
            pRetornoObtenerFechaHora.shora = Mid(sAnswer, 1, CInt(lFieldLength))

            lRet = SUCCESS
        End If

        Return lRet

    End Function

    ''' <summary>
    ''' Reads the fiscalization data in the order of stRetornoObtenerDatosFiscalizacion: the
    ''' taxpayer's name, address, RUC and DV, trade name, the distributor's name, RUC and DV, then
    ''' rates 1 to 4.
    ''' </summary>
    Public Function ObtenerDatosFiscalizacion() As UInt32

        Dim lRet As UInt32
        Dim lFieldLength As UInt32
        Dim sAnswer As String
        Dim sData As String = "&"
        Dim pError As Exception

        '----------------------------------------------

        PurgeMessage()

        lRet = AddMessageField(sData, 1)

        SendSerialMessage()

        Do
            lRet = GetCommunicationState()
        Loop While (lRet = BUSY)

        lRet = GetLastCommError()

        If lRet = SUCCESS Then

            ' The buffer is 150 spaces instead of 20, leaving room for long text fields such as
            ' name and address. Each field is read into this same buffer in turn.
            sAnswer = Space(150)

            lRet = GetMessageField(sAnswer, lFieldLength, 1)
            ' Text fields here are assigned even when empty, which clears the old value. The
            ' numeric fields below change only when their reply field has content.
            pRetornoObtenerDatosFiscalizacion.sRazonSocialContribuyente = Mid(sAnswer, 1, CInt(lFieldLength))

            lRet = GetMessageField(sAnswer, lFieldLength, 2)
            pRetornoObtenerDatosFiscalizacion.sDireccionFiscalContribuyente = Mid(sAnswer, 1, CInt(lFieldLength))

            lRet = GetMessageField(sAnswer, lFieldLength, 3)
            pRetornoObtenerDatosFiscalizacion.sRucContribuyente = Mid(sAnswer, 1, CInt(lFieldLength))

            lRet = GetMessageField(sAnswer, lFieldLength, 4)
            If lFieldLength > 0 Then
                Try
                    ' DV and rate fields go through CShort then CUShort, so they accept 0 to
                    ' 32767. Anything else stores 0.
                    pRetornoObtenerDatosFiscalizacion.usDvContribuyente = CUShort(CShort(Mid(sAnswer, 1, CInt(lFieldLength))))
                Catch pError
                    pRetornoObtenerDatosFiscalizacion.usDvContribuyente = 0
                End Try
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 5)
            pRetornoObtenerDatosFiscalizacion.sNombreComercial = Mid(sAnswer, 1, CInt(lFieldLength))

            lRet = GetMessageField(sAnswer, lFieldLength, 6)
            pRetornoObtenerDatosFiscalizacion.sRazonSocialDistribuidor = Mid(sAnswer, 1, CInt(lFieldLength))

            lRet = GetMessageField(sAnswer, lFieldLength, 7)
            pRetornoObtenerDatosFiscalizacion.sRucDistribuidor = Mid(sAnswer, 1, CInt(lFieldLength))

            lRet = GetMessageField(sAnswer, lFieldLength, 8)
            If lFieldLength > 0 Then
                Try
                    pRetornoObtenerDatosFiscalizacion.usDvDistribuidor = CUShort(CShort(Mid(sAnswer, 1, CInt(lFieldLength))))
                Catch pError
                    pRetornoObtenerDatosFiscalizacion.usDvDistribuidor = 0
                End Try
            End If

            ' Four rates are read back here, while ConfigurarDatosFiscalizacion sends five.
            lRet = GetMessageField(sAnswer, lFieldLength, 9)
            If lFieldLength > 0 Then
                Try
                    pRetornoObtenerDatosFiscalizacion.usTasa1 = CUShort(CShort(Mid(sAnswer, 1, CInt(lFieldLength))))
                Catch pError
                    pRetornoObtenerDatosFiscalizacion.usTasa1 = 0
                End Try
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 10)
            If lFieldLength > 0 Then
                Try
                    pRetornoObtenerDatosFiscalizacion.usTasa2 = CUShort(CShort(Mid(sAnswer, 1, CInt(lFieldLength))))
                Catch pError
                    pRetornoObtenerDatosFiscalizacion.usTasa2 = 0
                End Try
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 11)
            If lFieldLength > 0 Then
                Try
                    pRetornoObtenerDatosFiscalizacion.usTasa3 = CUShort(CShort(Mid(sAnswer, 1, CInt(lFieldLength))))
                Catch pError
                    pRetornoObtenerDatosFiscalizacion.usTasa3 = 0
                End Try
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 12)
            If lFieldLength > 0 Then
                Try
                    pRetornoObtenerDatosFiscalizacion.usTasa4 = CUShort(CShort(Mid(sAnswer, 1, CInt(lFieldLength))))
                Catch pError
                    pRetornoObtenerDatosFiscalizacion.usTasa4 = 0
                End Try
            End If

            lRet = SUCCESS
        End If

        Return lRet

    End Function

    ''' <summary>
    ''' Header line usNumeroLinea (vLinea_1 to vLinea_6) takes the text sTexto.
    ''' </summary>
    Public Function ConfigurarLineasEncabezado(ByVal usNumeroLinea As UInt16, ByVal sTexto As String) As UInt32
        ' The apostrophe is the command character for writing a header line. The trailer uses ")"
        ' with the same layout.
        Return ConfigurarLinea("'", usNumeroLinea, sTexto)
    End Function

    ''' <summary>
    ''' Reads header line usNumeroLinea into RetornoObtenerLineasEncabezado.
    ''' </summary>
    Public Function ObtenerLineasEncabezado(ByVal usNumeroLinea As UInt16) As UInt32
        ' Passes the header result field itself, so ObtenerLinea writes directly into what
        ' RetornoObtenerLineasEncabezado returns.
        Return ObtenerLinea("(", usNumeroLinea, pRetornoObtenerLineasEncabezado)
    End Function

    ''' <summary>
    ''' Trailer line usNumeroLinea (vLinea_1 to vLinea_6) takes the text sTexto.
    ''' </summary>
    Public Function ConfigurarLineasCola(ByVal usNumeroLinea As UInt16, ByVal sTexto As String) As UInt32
        ' Same layout as the header write; only the command character differs.
        Return ConfigurarLinea(")", usNumeroLinea, sTexto)
    End Function

    ''' <summary>
    ''' Reads trailer line usNumeroLinea into RetornoObtenerLineasCola.
    ''' </summary>
    Public Function ObtenerLineasCola(ByVal usNumeroLinea As UInt16) As UInt32
        ' Writes into the trailer field, leaving the header result untouched.
        Return ObtenerLinea("*", usNumeroLinea, pRetornoObtenerLineasCola)
    End Function

    ''' <summary>
    ''' Header and trailer lines share one layout: command, line number, text.
    ''' </summary>
    Private Function ConfigurarLinea(ByVal sComando As String, ByVal usNumeroLinea As UInt16, ByVal sTexto As String) As UInt32
        Dim lRet As UInt32
        Dim sField As String

        'Comando

        PurgeMessage()
        sField = sComando
        lRet = AddMessageField(sField, 1)

        'Linea
        sField = usNumeroLinea.ToString
        lRet = AddMessageField(sField, CUInt(Len(sField)))

        'Texto
        lRet = AddMessageField(sTexto, CUInt(Len(sTexto)))

        'Enviar mensaje
        SendSerialMessage()
        Do
            lRet = GetCommunicationState()
        Loop While (lRet = BUSY)

        ' Returns the communication code directly. Line writes read no reply fields.
        Return GetLastCommError()
    End Function

    ''' <summary>
    ''' Reads one header or trailer line into stLinea, which keeps its value on a communication error.
    ''' </summary>
    Private Function ObtenerLinea(ByVal sComando As String, ByVal usNumeroLinea As UInt16, ByRef stLinea As stRetornoObtenerLineas) As UInt32

        Dim lRet As UInt32
        Dim lFieldLength As UInt32
        Dim sAnswer As String
        Dim sData As String = sComando

        '-------------------------------
        PurgeMessage()
        lRet = AddMessageField(sData, 1)

        sData = usNumeroLinea.ToString
        lRet = AddMessageField(sData, CUInt(Len(sData)))

        SendSerialMessage()

        Do
            lRet = GetCommunicationState()
        Loop While (lRet = BUSY)

        lRet = GetLastCommError()

        If lRet = SUCCESS Then

            sAnswer = Space(150)

            lRet = GetMessageField(sAnswer, lFieldLength, 1)
            ' The line text replaces the previous one even when empty, because Mid with length 0
            ' returns an empty string.
            stLinea.sLinea = Mid(sAnswer, 1, CInt(lFieldLength))

            lRet = SUCCESS
        End If

        Return lRet

    End Function

    ''' <summary>
    ''' Sends the font and the carriage width, and reads back both as the printer keeps them.
    ''' </summary>
    Public Function ConfigurarFuente(ByVal bFuente As Byte, ByVal bAnchoCarro As Byte) As UInt32

        Dim lRet As UInt32
        Dim lFieldLength As UInt32
        Dim sAnswer As String
        Dim sData As String = "+"
        Dim pError As Exception

        '-------------------------------
        PurgeMessage()
        lRet = AddMessageField(sData, 1)

        ' Both values go out as decimal text of variable width. Font 2 and width 48 become "2" and
        ' "48", with lengths 1 and 2.
        sData = bFuente.ToString
        lRet = AddMessageField(sData, CUInt(Len(sData)))

        sData = bAnchoCarro.ToString
        lRet = AddMessageField(sData, CUInt(Len(sData)))

        SendSerialMessage()

        Do
            lRet = GetCommunicationState()
        Loop While (lRet = BUSY)

        lRet = GetLastCommError()

        If lRet = SUCCESS Then

            sAnswer = Space(20)

            lRet = GetMessageField(sAnswer, lFieldLength, 1)
            If lFieldLength > 0 Then
                Try
                    ' CByte accepts 0 to 255; text outside that range, or not numeric, stores 0.
                    ' The stored values come from the reply, not from the arguments.
                    pRetornoConfigFuente.bFuente = CByte(Mid(sAnswer, 1, CInt(lFieldLength)))
                Catch pError
                    pRetornoConfigFuente.bFuente = 0
                End Try
            End If

            lRet = GetMessageField(sAnswer, lFieldLength, 2)
            If lFieldLength > 0 Then
                Try
                    pRetornoConfigFuente.bAnchoCarro = CByte(Mid(sAnswer, 1, CInt(lFieldLength)))
                Catch pError
                    pRetornoConfigFuente.bAnchoCarro = 0
                End Try
            End If

            lRet = SUCCESS
        End If

        Return lRet

    End Function

    ''' <summary>
    ''' Reads the state word of the printing mechanism into RetornoObtenerEstadoMecanismo.
    ''' </summary>
    Public Function ObtenerEstadoMecanismo() As UInt32

        Dim lRet As UInt32
        Dim lFieldLength As UInt32
        Dim sAnswer As String
        Dim sData As String = "-"
        Dim pError As Exception

        '-------------------------------
        PurgeMessage()
        lRet = AddMessageField(sData, 1)

        SendSerialMessage()

        Do
            lRet = GetCommunicationState()
        Loop While (lRet = BUSY)

        lRet = GetLastCommError()

        If lRet = SUCCESS Then

            sAnswer = Space(20)

            lRet = GetMessageField(sAnswer, lFieldLength, 1)
            If lFieldLength > 0 Then
                Try
                    ' Unlike the other numeric fields, this one converts straight with CUShort, so
                    ' the full range 0 to 65535 is accepted.
                    pRetornoObtenerEstadoMecanismo.usEstadoMecanismo = CUShort(Mid(sAnswer, 1, CInt(lFieldLength)))
                Catch pError
                    pRetornoObtenerEstadoMecanismo.usEstadoMecanismo = 0
                End Try
            End If

            lRet = SUCCESS
        End If

        Return lRet

    End Function

    ''' <summary>
    ''' Feeds usLineas blank lines.
    ''' </summary>
    Public Function AvanzarPapel(ByVal usLineas As UInt16) As UInt32
        Dim lRet As UInt32
        Dim sField As String

        PurgeMessage()
        ' Paper feed command. Reads no reply fields and returns only the communication code.
        sField = "."
        lRet = AddMessageField(sField, 1)

        'Lineas
        sField = usLineas.ToString
        ' A count of 12 lines is sent as "12" with length 2.
        lRet = AddMessageField(sField, CUInt(Len(sField)))

        'Enviar mensaje
        SendSerialMessage()
        Do
            lRet = GetCommunicationState()
        Loop While (lRet = BUSY)

        Return GetLastCommError()
    End Function

    ''' <summary>
    ''' Opens drawer bCajon (vCajon_1 or vCajon_2).
    ''' </summary>
    Public Function AbrirCajonDinero(ByVal bCajon As Byte) As UInt32
        Dim lRet As UInt32
        Dim sField As String

        PurgeMessage()
        ' Drawer command. Like the other write-only commands, it returns the GetLastCommError
        ' code.
        sField = "/"
        lRet = AddMessageField(sField, 1)

        'Cajon
        sField = bCajon.ToString
        ' The length is fixed at 1, which fits the single-digit values of vCajon_1 (0) and
        ' vCajon_2 (1).
        lRet = AddMessageField(sField, 1)

        'Enviar mensaje
        SendSerialMessage()
        Do
            lRet = GetCommunicationState()
        Loop While (lRet = BUSY)

        Return GetLastCommError()
    End Function

    ''' <summary>
    ''' Sends "%" with the full fiscalization record only when uiKey matches the constant in the
    ''' check. With any other key, including the default 0, PurgeMessage is not called, nothing is
    ''' sent and the method returns 1.
    ''' </summary>
    Public Function ConfigurarDatosFiscalizacion(ByVal sRazonSocialContribuyente As String, _
                                                ByVal sDireccionFiscalContribuyente As String, _
                                                ByVal sRucContribuyente As String, _
                                                ByVal usDvContribuyente As UInt16, _
                                                ByVal sNombreComercial As String, _
                                                ByVal sRazonSocialDistribuidor As String, _
                                                ByVal sRucDistribuidor As String, _
                                                ByVal usDvDistribuidor As UInt16, _
                                                ByVal usTasa1 As UInt16, _
                                                ByVal usTasa2 As UInt16, _
                                                ByVal usTasa3 As UInt16, _
                                                ByVal usTasa4 As UInt16, _
                                                ByVal usTasa5 As UInt16, _
                                                Optional ByVal uiKey As UInt32 = 0) As UInt32
        Dim lRet As UInt32
        Dim sField As String

        'Condición acceso a función

        If (uiKey = 9426493) Then

            'Comando

            PurgeMessage()
            ' The field order differs from the reply read by ObtenerDatosFiscalizacion. Here the
            ' taxpayer's RUC and DV come first, then name, address and trade name, then the
            ' distributor's name, RUC and DV, then five rates.
            sField = "%"
            lRet = AddMessageField(sField, 1)

            'RUC Del Contribuyente
            lRet = AddMessageField(sRucContribuyente, CUInt(Len(sRucContribuyente)))

            '' DV de RUC
            sField = usDvContribuyente.ToString("D2")
            ' D2 pads to two digits, so a DV of 7 becomes "07". The fixed length 2 matches D2
            ' output for 0 to 99.
            lRet = AddMessageField(sField, 2)

            ''Razon Social del Contribuyente
            lRet = AddMessageField(sRazonSocialContribuyente, CUInt(Len(sRazonSocialContribuyente)))

            ''Domicilio Fiscal
            lRet = AddMessageField(sDireccionFiscalContribuyente, CUInt(Len(sDireccionFiscalContribuyente)))


            ''Nombre Comrcial del Contribuyente 
            lRet = AddMessageField(sNombreComercial, CUInt(Len(sNombreComercial)))

            ''Razon Social del Distribuidor
            lRet = AddMessageField(sRazonSocialDistribuidor, CUInt(Len(sRazonSocialDistribuidor)))

            ''RUC Del Distribuidor 
            lRet = AddMessageField(sRucDistribuidor, CUInt(Len(sRucDistribuidor)))


            ''DV de RUC del distribuidor
            sField = usDvDistribuidor.ToString("D2")
            ' The distributor's DV uses the same two-digit padding and fixed length as the
            ' taxpayer's.
            lRet = AddMessageField(sField, 2)

            '' Tasa impuesto 1
            sField = usTasa1.ToString("D4")
            ' D4 pads each rate to four digits: 500 becomes "0500" and 1000 stays "1000". The
            ' fixed length 4 matches values 0 to 9999.
            lRet = AddMessageField(sField, 4)

            '' Tasa impuesto 2
            sField = usTasa2.ToString("D4")
            lRet = AddMessageField(sField, 4)

            '' Tasa impuesto 3
            sField = usTasa3.ToString("D4")
            lRet = AddMessageField(sField, 4)

            '' Tasa impuesto 4
            sField = usTasa4.ToString("D4")
            lRet = AddMessageField(sField, 4)

            '' Tasa impuesto 5
            sField = usTasa5.ToString("D4")
            lRet = AddMessageField(sField, 4)

            'Enviar mensaje
            SendSerialMessage()
            Do
                lRet = GetCommunicationState()
            Loop While (lRet = BUSY)

            ' Returns the communication code. This command reads no reply fields.
            Return GetLastCommError()

        Else
            'Clave de bloqueo inválida
            Return 1
        End If

    End Function

#End Region


End Class
