' Sends one-character commands to a device over a serial link and copies its replies into shared
' return structures. The commands cover a start/end number request that returns a count, a master
' transaction record, a detail line, a finishing command and a search that takes a mode, type and
' document number. Each method runs the same sequence: PurgeMessage, then AddMessageField for the
' command and any parameters, then SendSerialMessage, then a poll of GetCommunicationState until
' it stops reporting BUSY. Only when GetLastCommError gives SUCCESS are reply fields read by
' position with GetMessageField into pRetornoIniciarReporte, pRetornoDatosMaestroTransacciones or
' pRetornoDatosDetalleTransacciones. Callers get a status code and read the data from those shared
' fields afterwards, so a later call can overwrite what an earlier one stored.
Option Strict Off
Option Explicit On

Imports System

Partial Public Class CyteDexClass

#Region "FUNCIONES PARA EL MODELO MA"
    ''' <summary>
    ''' USADO EN EL MODELO MA
    ''' </summary>
    Public Function IniciarReporteMaRangoCierresZ(ByVal usNumeroInicio As UInt16, ByVal usNumeroFin As UInt16) As UInteger
        ' GetMessageField reports each field's length in uiTamCampo, and the reply text is cut to
        ' that many characters.
        Dim uiTamCampo As UInteger
        Dim uiCodError As UInteger
        Dim sCadena As String
        Dim exError As Exception

        ' Clearing the message first keeps fields from an earlier command out of this request; all
        ' five methods here start this way.
        PurgeMessage()

        ' Field 1 of every request is a single command character, and any parameters follow as
        ' separate fields.
        sCadena = Chr(163)
        uiCodError = AddMessageField(sCadena, 1)

        ' Numbers are sent as plain decimal text with no padding, and the field length is the
        ' length of that text. A start of 25 goes out as "25" with length 2, and a start of 7 as
        ' "7" with length 1.
        sCadena = usNumeroInicio.ToString
        uiCodError = AddMessageField(sCadena, Len(usNumeroInicio.ToString))

        sCadena = usNumeroFin.ToString
        uiCodError = AddMessageField(sCadena, Len(usNumeroFin.ToString))

        SendSerialMessage()

        'ESPERAR RESPUESTA
        Do
            ' The poll has no pause and does not return until the state leaves BUSY, so the caller
            ' is blocked for the whole exchange.
            uiCodError = GetCommunicationState()
        Loop While uiCodError = BUSY

        ' The communication error, not the polling state, decides the outcome. On anything but
        ' SUCCESS, parsing is skipped, that code is returned, and pRetornoIniciarReporte is left
        ' as it was.
        uiCodError = GetLastCommError()
        If uiCodError = SUCCESS Then


            ' A 20-space buffer is handed to GetMessageField to receive the count field, and only
            ' the first uiTamCampo characters are used.
            sCadena = Space(20)
            uiCodError = GetMessageField(sCadena, uiTamCampo, 1)
            ' An empty count field leaves uiCantidadRegistros holding whatever an earlier call
            ' stored, because the structure is not reset here.
            If uiTamCampo > 0 Then
                Try
                    ' Text that CInt cannot convert, or that is beyond the Integer range, raises
                    ' an exception and the catch stores 0. For example, "125" becomes 125 while
                    ' "12A" becomes 0.
                    pRetornoIniciarReporte.uiCantidadRegistros = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoIniciarReporte.uiCantidadRegistros = 0
                End Try
            End If

            ' LOS DATOS DE RESPUESTA SE CONSULTAN CON LA FUNCION GetMessageField
            ' SE SUGIERE CREAR UNA ESTRUCTURA PARA MANEJAR GLOBALMENTE LAS RESPUESTAS DE LAS FUNCIONES


            ' CUALQUIER OTRO ERROR DEBE SER INDICADO AL USUARIO EN CADA BLOQUE APPLICATION DE LA RUTINA CALLER
            uiCodError = SUCCESS

        End If

        ' RETORNAR CODIGO ERROR

        Return uiCodError
    End Function

    ''' <summary>
    ''' USADO EN EL MODELO MA
    ''' </summary>
    Public Function ObtenerDatosMaestroMa() As UInteger
        Dim uiTamCampo As UInteger
        Dim uiCodError As UInteger
        Dim sCadena As String
        Dim exError As Exception

        PurgeMessage()

        ' The master request is only the command character, with no parameters.
        sCadena = Chr(165)
        uiCodError = AddMessageField(sCadena, 1)

        SendSerialMessage()

        'ESPERAR RESPUESTA
        Do
            uiCodError = GetCommunicationState()
        Loop While uiCodError = BUSY

        uiCodError = GetLastCommError()
        ' The reset and parsing happen only on a successful exchange. Otherwise the previous
        ' master record stays intact and the error code is returned.
        If uiCodError = SUCCESS Then
            ' Each document starts from an empty record, so nothing is kept from the previous one.
            pRetornoDatosMaestroTransacciones = New stRetornoDatosMaestroTransacciones

            ' One 150-character buffer is reused for all 21 fields. Each value is taken as its
            ' first uiTamCampo characters, so anything beyond that length in the buffer is
            ' ignored.
            sCadena = Space(150)
            ' Each GetMessageField status is overwritten by the next read and finally by SUCCESS,
            ' so a field that could not be read shows up only as an empty or zero value.
            uiCodError = GetMessageField(sCadena, uiTamCampo, 1)
            ' An empty numeric field skips this assignment and stays 0. Text fields have no such
            ' guard and simply become empty.
            If uiTamCampo > 0 Then
                Try
                    ' CShort limits this field to -32768 to 32767. "3" becomes 3, while "40000"
                    ' overflows, is caught, and stores 0.
                    pRetornoDatosMaestroTransacciones.usTipoDocumento = CShort(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.usTipoDocumento = 0
                End Try
            End If

            uiCodError = GetMessageField(sCadena, uiTamCampo, 2)
            If uiTamCampo > 0 Then
                Try
                    ' CInt covers values up to 2147483647; a longer number overflows and the catch
                    ' stores 0.
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumento = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumento = 0
                End Try
            End If


            uiCodError = GetMessageField(sCadena, uiTamCampo, 3)
            ' Text fields are copied as received. Mid with a length of 0 returns an empty string,
            ' so a missing date is stored as empty rather than skipped.
            pRetornoDatosMaestroTransacciones.sFechaDocumento = Mid(sCadena, 1, uiTamCampo)


            uiCodError = GetMessageField(sCadena, uiTamCampo, 4)
            pRetornoDatosMaestroTransacciones.sHoraDocumento = Mid(sCadena, 1, uiTamCampo)

            uiCodError = GetMessageField(sCadena, uiTamCampo, 5)
            pRetornoDatosMaestroTransacciones.sRucComprador = Mid(sCadena, 1, uiTamCampo)


            uiCodError = GetMessageField(sCadena, uiTamCampo, 6)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.usDvComprador = CShort(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.usDvComprador = 0
                End Try
            End If

            uiCodError = GetMessageField(sCadena, uiTamCampo, 7)
            pRetornoDatosMaestroTransacciones.sNombreComprador = Mid(sCadena, 1, uiTamCampo)

            ' Valor Exento
            uiCodError = GetMessageField(sCadena, uiTamCampo, 8)
            If uiTamCampo > 0 Then
                Try
                    ' Fields 8 to 16 hold the exempt amount and then a sale and tax pair for each
                    ' of four rates. Each is parsed on its own, so one bad value zeroes only its
                    ' own field.
                    pRetornoDatosMaestroTransacciones.uiMontoExento = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoExento = 0
                End Try
            End If
            ' Tasa 1
            uiCodError = GetMessageField(sCadena, uiTamCampo, 9)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta1 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoVenta1 = 0
                End Try
            End If
            uiCodError = GetMessageField(sCadena, uiTamCampo, 10)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto1 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto1 = 0
                End Try
            End If
            ' Tasa 2
            uiCodError = GetMessageField(sCadena, uiTamCampo, 11)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta2 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoVenta2 = 0
                End Try
            End If
            uiCodError = GetMessageField(sCadena, uiTamCampo, 12)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto2 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto2 = 0
                End Try
            End If
            ' Tasa 3
            uiCodError = GetMessageField(sCadena, uiTamCampo, 13)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta3 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoVenta3 = 0
                End Try
            End If
            uiCodError = GetMessageField(sCadena, uiTamCampo, 14)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto3 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto3 = 0
                End Try
            End If
            ' Tasa 4
            uiCodError = GetMessageField(sCadena, uiTamCampo, 15)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta4 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoVenta4 = 0
                End Try
            End If
            uiCodError = GetMessageField(sCadena, uiTamCampo, 16)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto4 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto4 = 0
                End Try
            End If

            uiCodError = GetMessageField(sCadena, uiTamCampo, 17)
            If uiTamCampo > 0 Then
                Try
                    ' Field 17 goes to uiMontoDescuento with the same empty and error handling as
                    ' the amounts.
                    pRetornoDatosMaestroTransacciones.uiMontoDescuento = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoDescuento = 0
                End Try
            End If

            uiCodError = GetMessageField(sCadena, uiTamCampo, 18)
            If uiTamCampo > 0 Then
                Try
                    ' The item count is converted with CShort, so a count above 32767 is stored as
                    ' 0 by the catch.
                    pRetornoDatosMaestroTransacciones.usCantidadItems = CShort(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.usCantidadItems = 0
                End Try
            End If

            uiCodError = GetMessageField(sCadena, uiTamCampo, 19)
            If uiTamCampo > 0 Then
                Try
                    ' Text is assigned with no explicit conversion, which Option Strict Off
                    ' allows. If that implicit conversion throws, the catch stores 0.
                    pRetornoDatosMaestroTransacciones.bIndicadorAnulacion = Mid(sCadena, 1, uiTamCampo)
                Catch exError
                    pRetornoDatosMaestroTransacciones.bIndicadorAnulacion = 0
                End Try
            End If


            'PARA ANULACIONES
            uiCodError = GetMessageField(sCadena, uiTamCampo, 20)
            ' Fields 20 and 21 identify the referenced document for voids. When they are empty,
            ' the reference number stays 0 and the serial becomes empty.
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumentoReferencia = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumentoReferencia = 0
                End Try
            End If

            uiCodError = GetMessageField(sCadena, uiTamCampo, 21)
            pRetornoDatosMaestroTransacciones.sSerialReferencia = Mid(sCadena, 1, uiTamCampo)


            ' LOS DATOS DE RESPUESTA SE CONSULTAN CON LA FUNCION GetMessageField
            ' SE SUGIERE CREAR UNA ESTRUCTURA PARA MANEJAR GLOBALMENTE LAS RESPUESTAS DE LAS FUNCIONES


            uiCodError = SUCCESS

        End If

        ' RETORNAR CODIGO ERROR
        Return uiCodError
    End Function

    ''' <summary>
    ''' USADO EN EL MODELO MA
    ''' </summary>
    Public Function ObtenerDatosDetalleMa() As UInteger
        Dim uiTamCampo As UInteger
        Dim uiCodError As UInteger
        Dim sCadena As String
        Dim exError As Exception

        PurgeMessage()

        ' The detail request is only the command character, and each successful call reads one
        ' line into pRetornoDatosDetalleTransacciones.
        sCadena = Chr(166)
        uiCodError = AddMessageField(sCadena, 1)

        SendSerialMessage()

        'ESPERAR RESPUESTA
        Do
            ' Same unpaused poll as the other commands; it returns only once the state is no
            ' longer BUSY.
            uiCodError = GetCommunicationState()
        Loop While uiCodError = BUSY

        uiCodError = GetLastCommError()
        ' The detail structure is not recreated, so a numeric field that arrives empty keeps the
        ' previous line's value. If the last item had uiPrecio 500 and this reply's field 5 is
        ' empty, uiPrecio stays 500. Text fields are always overwritten, with an empty string when
        ' their length is 0.
        If uiCodError = SUCCESS Then

            sCadena = Space(150)
            uiCodError = GetMessageField(sCadena, uiTamCampo, 1)


            If uiTamCampo > 0 Then
                Try
                    ' Field 1 is converted with CShort; non-numeric or out-of-range text stores 0.
                    pRetornoDatosDetalleTransacciones.usTipo = CShort(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosDetalleTransacciones.usTipo = 0
                End Try
            End If

            uiCodError = GetMessageField(sCadena, uiTamCampo, 2)
            pRetornoDatosDetalleTransacciones.sCodigo = Mid(sCadena, 1, uiTamCampo)

            uiCodError = GetMessageField(sCadena, uiTamCampo, 3)
            If uiTamCampo > 0 Then
                Try
                    ' Quantity (field 3) and price (field 5) are whole Integers from CInt, and
                    ' conversion failures store 0.
                    pRetornoDatosDetalleTransacciones.uiCantidad = CInt(Mid(sCadena, 1, uiTamCampo))

                Catch exError
                    pRetornoDatosDetalleTransacciones.uiCantidad = 0
                End Try
            End If

            uiCodError = GetMessageField(sCadena, uiTamCampo, 4)
            pRetornoDatosDetalleTransacciones.sDescripcion = Mid(sCadena, 1, uiTamCampo)

            uiCodError = GetMessageField(sCadena, uiTamCampo, 5)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosDetalleTransacciones.uiPrecio = CInt(Mid(sCadena, 1, uiTamCampo))

                Catch exError
                    pRetornoDatosDetalleTransacciones.uiPrecio = 0
                End Try
            End If


            uiCodError = GetMessageField(sCadena, uiTamCampo, 6)
            ' The tax type is assigned straight from the text, relying on Option Strict Off for
            ' the conversion to the field's type.
            pRetornoDatosDetalleTransacciones.bTipoImpuesto = Mid(sCadena, 1, uiTamCampo)

            ' Statuses from the field reads are discarded, so a successful exchange always returns
            ' SUCCESS.
            uiCodError = SUCCESS

        End If

        ' RETORNAR CODIGO ERROR
        Return uiCodError
    End Function

    ''' <summary>
    ''' Función Para el Modelo MA
    ''' </summary>
    Public Function FinalizarLecturaMa() As UInteger
        Dim uiCodError As UInteger
        Dim sCadena As String

        ' LIMPIAR EL MENSAJE EN LA PILA DE RECEPCION CON LA FUNCION PURGEMESSAGE
        PurgeMessage()

        ' The finishing request is only the command character, and no reply fields are read.
        sCadena = Chr(167)
        uiCodError = AddMessageField(sCadena, 1)

        ' ENVIAR COMANDO POR EL PUERTO SERIE
        SendSerialMessage()

        'ESPERAR RESPUESTA
        Do
            ' Once the state leaves BUSY, the method returns GetLastCommError through its function
            ' name, so the caller sees the raw communication status.
            uiCodError = GetCommunicationState()
        Loop While uiCodError = BUSY

        'LEER ULTIMO COMANDO RECIBIDO
        FinalizarLecturaMa = GetLastCommError()

    End Function

    ''' <summary>
    ''' USADO EN EL MODELO MA
    ''' </summary>
    Public Function BusquedaReimpresionMa(ByVal bModo As Byte, ByVal bTipo As Byte, ByVal uiNumDoc As UInteger) As UInteger
        Dim uiTamCampo As UInteger
        Dim uiCodError As UInteger
        Dim sCadena As String
        Dim exError As Exception

        PurgeMessage()

        ' Request fields go out in this order: command character, mode, type, document number.
        sCadena = Chr(168)
        uiCodError = AddMessageField(sCadena, 1)

        ' bModo is sent as unpadded decimal text, so 1 becomes "1" with length 1.
        sCadena = bModo.ToString
        uiCodError = AddMessageField(sCadena, Len(bModo.ToString))

        ' bTipo is formatted with D2 and sent with a fixed length of 2, so 5 becomes "05" and 12
        ' stays "12".
        sCadena = bTipo.ToString("D2")
        uiCodError = AddMessageField(sCadena, 2)

        ' uiNumDoc is unpadded, so 1500 is sent as "1500" with length 4.
        sCadena = uiNumDoc.ToString
        uiCodError = AddMessageField(sCadena, Len(uiNumDoc.ToString))

        SendSerialMessage()

        'ESPERAR RESPUESTA
        Do
            uiCodError = GetCommunicationState()
        Loop While uiCodError = BUSY

        uiCodError = GetLastCommError()
        ' The reply uses the same 21-field layout as ObtenerDatosMaestroMa and fills the same
        ' pRetornoDatosMaestroTransacciones. The structure is not recreated first, so numeric
        ' fields that arrive empty keep the values from the previous master read or search.
        If uiCodError = SUCCESS Then
            ' Buffer reuse and cutting to uiTamCampo work as in the master read.
            sCadena = Space(150)
            uiCodError = GetMessageField(sCadena, uiTamCampo, 1)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.usTipoDocumento = CShort(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.usTipoDocumento = 0
                End Try
            End If

            uiCodError = GetMessageField(sCadena, uiTamCampo, 2)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumento = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumento = 0
                End Try
            End If


            uiCodError = GetMessageField(sCadena, uiTamCampo, 3)
            pRetornoDatosMaestroTransacciones.sFechaDocumento = Mid(sCadena, 1, uiTamCampo)


            uiCodError = GetMessageField(sCadena, uiTamCampo, 4)
            pRetornoDatosMaestroTransacciones.sHoraDocumento = Mid(sCadena, 1, uiTamCampo)

            uiCodError = GetMessageField(sCadena, uiTamCampo, 5)
            pRetornoDatosMaestroTransacciones.sRucComprador = Mid(sCadena, 1, uiTamCampo)


            uiCodError = GetMessageField(sCadena, uiTamCampo, 6)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.usDvComprador = CShort(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.usDvComprador = 0
                End Try
            End If

            uiCodError = GetMessageField(sCadena, uiTamCampo, 7)
            pRetornoDatosMaestroTransacciones.sNombreComprador = Mid(sCadena, 1, uiTamCampo)

            ' Valor Exento
            uiCodError = GetMessageField(sCadena, uiTamCampo, 8)
            If uiTamCampo > 0 Then
                Try
                    ' The amounts, discount and item count follow the same rules: out-of-range or
                    ' non-numeric text becomes 0, and an empty field changes nothing.
                    pRetornoDatosMaestroTransacciones.uiMontoExento = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoExento = 0
                End Try
            End If
            ' Tasa 1
            uiCodError = GetMessageField(sCadena, uiTamCampo, 9)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta1 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoVenta1 = 0
                End Try
            End If
            uiCodError = GetMessageField(sCadena, uiTamCampo, 10)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto1 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto1 = 0
                End Try
            End If
            ' Tasa 2
            uiCodError = GetMessageField(sCadena, uiTamCampo, 11)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta2 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoVenta2 = 0
                End Try
            End If
            uiCodError = GetMessageField(sCadena, uiTamCampo, 12)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto2 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto2 = 0
                End Try
            End If
            ' Tasa 3
            uiCodError = GetMessageField(sCadena, uiTamCampo, 13)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta3 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoVenta3 = 0
                End Try
            End If
            uiCodError = GetMessageField(sCadena, uiTamCampo, 14)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto3 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto3 = 0
                End Try
            End If
            ' Tasa 4
            uiCodError = GetMessageField(sCadena, uiTamCampo, 15)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta4 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoVenta4 = 0
                End Try
            End If
            uiCodError = GetMessageField(sCadena, uiTamCampo, 16)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto4 = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto4 = 0
                End Try
            End If

            'Descuento
            uiCodError = GetMessageField(sCadena, uiTamCampo, 17)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoDescuento = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiMontoDescuento = 0
                End Try
            End If

            uiCodError = GetMessageField(sCadena, uiTamCampo, 18)
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.usCantidadItems = CShort(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.usCantidadItems = 0
                End Try
            End If



            uiCodError = GetMessageField(sCadena, uiTamCampo, 19)
            If uiTamCampo > 0 Then
                Try
                    ' The void indicator again depends on implicit conversion from text, with 0
                    ' stored if it throws.
                    pRetornoDatosMaestroTransacciones.bIndicadorAnulacion = Mid(sCadena, 1, uiTamCampo)
                Catch exError
                    pRetornoDatosMaestroTransacciones.bIndicadorAnulacion = 0
                End Try
            End If


            ''PARA ANULACIONES
            uiCodError = GetMessageField(sCadena, uiTamCampo, 20)
            ' Here an empty field 20 leaves the reference number from the previous record instead
            ' of 0, because nothing reset it.
            If uiTamCampo > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumentoReferencia = CInt(Mid(sCadena, 1, uiTamCampo))
                Catch exError
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumentoReferencia = 0
                End Try
            End If

            uiCodError = GetMessageField(sCadena, uiTamCampo, 21)
            ' The referenced serial is assigned even when empty, so it does not carry over from an
            ' earlier record.
            pRetornoDatosMaestroTransacciones.sSerialReferencia = Mid(sCadena, 1, uiTamCampo)


            ' LOS DATOS DE RESPUESTA SE CONSULTAN CON LA FUNCION GetMessageField
            ' SE SUGIERE CREAR UNA ESTRUCTURA PARA MANEJAR GLOBALMENTE LAS RESPUESTAS DE LAS FUNCIONES

            uiCodError = SUCCESS

        End If

        ' RETORNAR CODIGO ERROR

        Return uiCodError
    End Function
#End Region

End Class
