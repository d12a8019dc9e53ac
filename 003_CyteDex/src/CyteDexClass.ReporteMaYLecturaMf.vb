' Each public method runs one blocking request and response over the serial link. It clears the
' outgoing message, adds a one-character command code and the argument fields, sends the message,
' spins until the communication state is no longer BUSY, and then reads the last communication
' error. On success, answer fields are read by position with GetMessageField and converted into
' shared result structures: pRetornoIniciarReporte receives the record count from the range-start
' calls, and pRetornoDatosMaestroTransacciones receives one transaction record. Numeric fields
' that fail to convert become 0, while empty numeric fields keep whatever value the structure
' already held. The class records nothing about which call came before, so the order of start,
' fetch and finish calls is left to the caller.
Option Strict Off
Option Explicit On

Partial Public Class CyteDexClass
    Implements _CyteDexClass

    ' Funciones del u-Max Ma

    Public Function IniciarReporteMaRangoFechas(ByVal sFechaInicio As String, ByVal sFechaFin As String, ByVal usFiltroTransacciones As UInt16) As UInteger _
        Implements _CyteDexClass.IniciarReporteMaRangoFechas

        Dim szField As String
        Dim lAnswerLen As UInteger
        Dim lRet As UInteger
        Dim szAnswer As String
        Dim exExec As Exception
        ' The single character sent as the first field selects the command, and each method in
        ' this class sends its own code.
        Const CODIGO As String = "x"

        ' Clearing the message first keeps fields left from an earlier call from being sent with
        ' this command.
        PurgeMessage()

        lRet = AddMessageField(CODIGO, 1)
        ' Both dates are added with a fixed declared length of 8, whatever the length of the
        ' string passed in.
        lRet = AddMessageField(sFechaInicio, 8)
        lRet = AddMessageField(sFechaFin, 8)
        szField = usFiltroTransacciones.ToString
        ' Numbers travel as decimal text whose declared length is the length of that text, so a
        ' filter of 5 is sent as "5" with length 1 and a filter of 1024 as "1024" with length 4.
        lRet = AddMessageField(szField, Len(usFiltroTransacciones.ToString))

        SendSerialMessage()

        ' The loop polls without any pause or timeout, so the method does not return until the
        ' state leaves BUSY.
        Do
            lRet = GetCommunicationState()
        Loop While lRet = BUSY

        ' Only the error read after sending decides success; the values returned by
        ' AddMessageField are overwritten and never checked.
        lRet = GetLastCommError()

        If lRet = SUCCESS Then

            ' The buffer is filled with 20 spaces, and only the first lAnswerLen characters are
            ' taken from it afterwards.
            szAnswer = Space(20)
            lRet = GetMessageField(szAnswer, lAnswerLen, 1)

            ' An empty answer field skips the assignment, so uiCantidadRegistros keeps the count
            ' from any earlier call.
            If lAnswerLen > 0 Then
                Try
                    pRetornoIniciarReporte.uiCantidadRegistros = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    ' Text that cannot convert to Integer, such as letters or a value past Integer
                    ' range, is stored as a count of 0 rather than raising an error.
                    pRetornoIniciarReporte.uiCantidadRegistros = 0
                End Try
            End If

            ' Once the send has succeeded the method reports SUCCESS, whatever GetMessageField
            ' returned.
            lRet = SUCCESS

        End If

        Return lRet

    End Function

    ''' <summary>
    ''' This is the same exchange as the date-range start, but it is bounded by two numbers and sent
    ''' with its own command code; each number uses its text length as its declared field length.
    ''' </summary>
    Public Function IniciarReporteMaRangoCierresZ(ByVal usNumeroInicio As UInt16, _
                ByVal usNumeroFin As UInt16, ByVal usFiltroTransacciones As UInt16) _
                As UInteger Implements _CyteDexClass.IniciarReporteMaRangoCierresZ

        Dim szField As String
        Dim lAnswerLen As UInteger
        Dim lRet As UInteger
        Dim szAnswer As String
        Dim exExec As Exception
        Const CODIGO As String = "y"

        PurgeMessage()

        lRet = AddMessageField(CODIGO, 1)
        szField = usNumeroInicio.ToString
        ' A start number of 12 is sent as "12" with length 2, so field widths vary with the size
        ' of each value.
        lRet = AddMessageField(szField, Len(usNumeroInicio.ToString))
        szField = usNumeroFin.ToString
        lRet = AddMessageField(szField, Len(usNumeroFin.ToString))
        szField = usFiltroTransacciones.ToString
        lRet = AddMessageField(szField, Len(usFiltroTransacciones.ToString))

        SendSerialMessage()

        Do
            lRet = GetCommunicationState()
        Loop While lRet = BUSY

        lRet = GetLastCommError()

        If lRet = SUCCESS Then

            ' The answer is read exactly as in the date-range start, and a failed conversion again
            ' stores 0.
            szAnswer = Space(20)
            lRet = GetMessageField(szAnswer, lAnswerLen, 1)

            If lAnswerLen > 0 Then
                Try
                    pRetornoIniciarReporte.uiCantidadRegistros = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoIniciarReporte.uiCantidadRegistros = 0
                End Try
            End If

            lRet = SUCCESS

        End If

        Return lRet

    End Function

    ''' <summary>
    ''' This sends a command with no arguments and decodes a 21-field answer into
    ''' pRetornoDatosMaestroTransacciones, with each field fixed by its position.
    ''' </summary>
    Public Function ObtenerDatosReporteMa() As UInteger _
          Implements _CyteDexClass.ObtenerDatosReporteMa

        Dim lAnswerLen As UInteger
        Dim lRet As UInteger
        Dim szAnswer As String
        Dim exExec As Exception
        Const CODIGO As String = "z"

        PurgeMessage()

        lRet = AddMessageField(CODIGO, 1)

        SendSerialMessage()

        Do
            lRet = GetCommunicationState()
        Loop While lRet = BUSY

        lRet = GetLastCommError()

        If lRet = SUCCESS Then

            ' A single 150-space buffer is reused for all 21 fields, and every read keeps only the
            ' first lAnswerLen characters, so leftover text past that length is ignored.
            szAnswer = Space(150)
            lRet = GetMessageField(szAnswer, lAnswerLen, 1)

            If lAnswerLen > 0 Then
                Try
                    ' Numeric fields are converted to the target type, Short in this case, and any
                    ' conversion failure stores 0; for example, "70000" overflows Short and
                    ' becomes 0.
                    pRetornoDatosMaestroTransacciones.usTipoDocumento = CType(Mid$(szAnswer, 1, lAnswerLen), Short)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.usTipoDocumento = 0
                End Try
            End If

            ' The numeric fields that follow share the same rule: an empty field leaves the prior
            ' value from an earlier record in place.
            lRet = GetMessageField(szAnswer, lAnswerLen, 2)
            If lAnswerLen > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumento = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumento = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 3)
            ' Text fields are copied with no emptiness check, so a zero-length field stores an
            ' empty string instead of keeping the old value.
            pRetornoDatosMaestroTransacciones.sFechaDocumento = Mid$(szAnswer, 1, lAnswerLen)

            lRet = GetMessageField(szAnswer, lAnswerLen, 4)
            pRetornoDatosMaestroTransacciones.sHoraDocumento = Mid$(szAnswer, 1, lAnswerLen)

            lRet = GetMessageField(szAnswer, lAnswerLen, 5)
            pRetornoDatosMaestroTransacciones.sRucComprador = Mid$(szAnswer, 1, lAnswerLen)
            ' Field 6 is read here and converted below as a Short under the same empty-field and
            ' failed-conversion rules.
            lRet = GetMessageField(szAnswer, lAnswerLen, 6)

            If lAnswerLen > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.usDvComprador = CType(Mid$(szAnswer, 1, lAnswerLen), Short)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.usDvComprador = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 7)
            pRetornoDatosMaestroTransacciones.sNombreComprador = Mid$(szAnswer, 1, lAnswerLen)

            lRet = GetMessageField(szAnswer, lAnswerLen, 8)
            If lAnswerLen > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoExento = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.uiMontoExento = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 9)
            If lAnswerLen > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta1 = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.uiMontoVenta1 = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 10)
            If lAnswerLen > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto1 = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto1 = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 11)
            If lAnswerLen > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta2 = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.uiMontoVenta2 = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 12)
            If lAnswerLen > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto2 = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto2 = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 13)
            If lAnswerLen > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta3 = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.uiMontoVenta3 = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 14)
            If lAnswerLen > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto3 = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto3 = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 15)
            If lAnswerLen > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta4 = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.uiMontoVenta4 = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 16)
            If lAnswerLen > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto4 = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto4 = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 17)
            If lAnswerLen > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoDescuento = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.uiMontoDescuento = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 18)
            If lAnswerLen > 0 Then
                Try
                    ' Text beyond Short range, such as "40000", makes the conversion throw, and
                    ' the item count is stored as 0.
                    pRetornoDatosMaestroTransacciones.usCantidadItems = CType(Mid$(szAnswer, 1, lAnswerLen), Short)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.usCantidadItems = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 19)
            If lAnswerLen > 0 Then
                Try
                    ' The conversion to Byte accepts only 0 to 255, so "256" or any non-numeric
                    ' text stores 0.
                    pRetornoDatosMaestroTransacciones.bIndicadorAnulacion = CType(Mid$(szAnswer, 1, lAnswerLen), Byte)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.bIndicadorAnulacion = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 20)
            If lAnswerLen > 0 Then
                Try
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumentoReferencia = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumentoReferencia = 0
                End Try
            End If

            lRet = GetMessageField(szAnswer, lAnswerLen, 21)
            ' Field 21 is the last field read, and any further fields in the answer are not
            ' examined.
            pRetornoDatosMaestroTransacciones.sSerialReferencia = Mid$(szAnswer, 1, lAnswerLen)

            ' As in the other methods, success depends only on the communication error and not on
            ' the individual field reads.
            lRet = SUCCESS

        End If

        Return lRet

    End Function

    ''' <summary>
    ''' The command carries only its code and reads no answer fields.
    ''' </summary>
    Public Function FinalizarReporteMa() As UInteger _
          Implements _CyteDexClass.FinalizarReporteMa

        Dim lRet As UInteger
        Const CODIGO As String = "{"

        PurgeMessage()

        lRet = AddMessageField(CODIGO, 1)

        SendSerialMessage()

        Do
            lRet = GetCommunicationState()
        Loop While lRet = BUSY

        ' The communication error is returned directly, so the result is SUCCESS or the device
        ' error code.
        Return GetLastCommError()

    End Function

    ' Funciones del u-Max Mf

    Public Function IniciarLecturaMfRangoFechas(ByVal sFechaInicio As String, ByVal sFechaFin As String) As UInteger _
        Implements _CyteDexClass.IniciarLecturaMfRangoFechas

        Dim szField As String
        Dim lAnswerLen As UInteger
        Dim lRet As UInteger
        Dim szAnswer As String
        Dim exExec As Exception

        ' Here the command code is built from a character code instead of a string literal, but it
        ' is still sent as one field of length 1.
        szField = Chr(161)

        PurgeMessage()

        ' No filter argument is sent, only the code and two dates of declared length 8.
        lRet = AddMessageField(szField, 1)
        lRet = AddMessageField(sFechaInicio, 8)
        lRet = AddMessageField(sFechaFin, 8)

        SendSerialMessage()

        Do
            lRet = GetCommunicationState()
        Loop While lRet = BUSY

        lRet = GetLastCommError()

        If lRet = SUCCESS Then

            szAnswer = Space(20)
            lRet = GetMessageField(szAnswer, lAnswerLen, 1)

            ' In these two methods the count is stored when GetMessageField returns a value
            ' greater than zero, not when lAnswerLen is greater than zero.
            If lRet > 0 Then
                Try
                    pRetornoIniciarReporte.uiCantidadRegistros = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoIniciarReporte.uiCantidadRegistros = 0
                End Try
            End If

            lRet = SUCCESS

        End If

        Return lRet

    End Function

    ''' <summary>
    ''' This sends the number-bounded start with its own character code and no filter field, then
    ''' stores the returned count in pRetornoIniciarReporte.
    ''' </summary>
    Public Function IniciarLecturaMfRangoCierresZ(ByVal usNumeroInicio As UInt16, _
        ByVal usNumeroFin As UInt16) As UInteger Implements _CyteDexClass.IniciarLecturaMfRangoCierresZ

        Dim szField As String
        Dim lAnswerLen As UInteger
        Dim lRet As UInteger
        Dim szAnswer As String
        Dim exExec As Exception

        szField = Chr(160)

        PurgeMessage()

        lRet = AddMessageField(szField, 1)
        szField = usNumeroInicio.ToString
        lRet = AddMessageField(szField, Len(usNumeroInicio.ToString))
        szField = usNumeroFin.ToString
        ' The end number, like the start number, has a declared length equal to its decimal text,
        ' so 7 goes out as "7" with length 1.
        lRet = AddMessageField(szField, Len(usNumeroFin.ToString))

        SendSerialMessage()

        Do
            lRet = GetCommunicationState()
        Loop While lRet = BUSY

        lRet = GetLastCommError()

        If lRet = SUCCESS Then

            szAnswer = Space(20)
            ' The count is read from the first answer field into the same 20-space buffer used by
            ' the other start methods.
            lRet = GetMessageField(szAnswer, lAnswerLen, 1)

            If lRet > 0 Then
                Try
                    pRetornoIniciarReporte.uiCantidadRegistros = CType(Mid$(szAnswer, 1, lAnswerLen), Integer)
                Catch exExec
                    pRetornoIniciarReporte.uiCantidadRegistros = 0
                End Try
            End If

            lRet = SUCCESS

        End If

        Return lRet

    End Function

End Class
