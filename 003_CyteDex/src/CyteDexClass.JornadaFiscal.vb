' Reads fiscal-day data from a device over a serial message link and starts a date-range report.
' Both public functions follow the same exchange: PurgeMessage, one AddMessageField call per
' outgoing field, SendSerialMessage, a poll of GetCommunicationState until it stops returning
' BUSY, and then GetLastCommError. Reply fields are read only when that error is SUCCESS. They
' come from GetMessageField through a shared 20-character buffer and are copied into the class
' members pRetornoDatosMemoriaFiscal or pRetornoIniciarReporte. Those members are written in
' place, not rebuilt, so any value a call does not overwrite remains from an earlier call.
Option Strict Off
Option Explicit On

Partial Public Class CyteDexClass


    ''' <summary>
    ''' Sends the single-field command "r" and, after a successful exchange, unpacks 42 reply
    ''' fields. Field 1 is converted to UShort, fields 2 to 5 are copied as text, and fields 6 to 42
    ''' are converted to numbers. Each member is tied to its reply position only by the literal
    ''' index passed to GetMessageField, so changing one index moves that member onto another
    ''' field's data. Returns SUCCESS even when individual fields are empty or fail to convert, and
    ''' otherwise returns the communication error code.
    ''' </summary>
    Public Function InformacionJornadaFiscal() As UInteger


        ' intResult is reused throughout: it holds AddMessageField's result, then each polled
        ' state, then the error code, then per-field results. Only the value taken from
        ' GetLastCommError decides the outcome.
        Dim intResult As UInteger
        Dim strBuffer As String
        Dim intLength As UInteger
        Dim strCommand As String

        Call PurgeMessage()

        ' The command is this one text field with no parameters after it, unlike
        ' IniciarReporteMfRangoFechas, which adds three more fields.
        strCommand = "r"
        intResult = AddMessageField(strCommand, 1)
        Call SendSerialMessage()
        ' Polls with no delay or timeout, so the calling thread is held until
        ' GetCommunicationState returns something other than BUSY. Any non-BUSY state ends the
        ' loop, and success is judged separately by GetLastCommError.
        Do
            intResult = GetCommunicationState()
        Loop Until intResult <> BUSY
        intResult = GetLastCommError()
        If intResult = SUCCESS Then
            ' One 20-space buffer is reused for every field. intLength tells how many leading
            ' characters belong to the current field, and Mid keeps only those, so characters left
            ' over from an earlier, longer field are dropped.
            strBuffer = Space(20)
            intResult = GetMessageField(strBuffer, intLength, 1)
            ' A zero length skips the assignment, leaving usNumeroZ at whatever an earlier call
            ' stored.
            If intLength > 0 Then
                Try
                    ' Text that is not numeric or lies outside the UShort range (above 65535)
                    ' throws and is stored as 0. For example, "00123" gives 123.
                    pRetornoDatosMemoriaFiscal.usNumeroZ = CUShort(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.usNumeroZ = 0
                End Try
            End If
            ' Fields 2 to 5 are assigned with no length check. An empty field gives Mid a length
            ' of 0 and so an empty string, which means these four members are replaced on every
            ' successful exchange.
            intResult = GetMessageField(strBuffer, intLength, 2)
            pRetornoDatosMemoriaFiscal.sFechaZ = Mid(strBuffer, 1, intLength)
            intResult = GetMessageField(strBuffer, intLength, 3)
            pRetornoDatosMemoriaFiscal.sHoraZ = Mid(strBuffer, 1, intLength)
            intResult = GetMessageField(strBuffer, intLength, 4)
            pRetornoDatosMemoriaFiscal.sFechaInicioZ = Mid(strBuffer, 1, intLength)
            intResult = GetMessageField(strBuffer, intLength, 5)
            pRetornoDatosMemoriaFiscal.sHoraInicioZ = Mid(strBuffer, 1, intLength)
            intResult = GetMessageField(strBuffer, intLength, 6)
            ' As with field 1, an empty field leaves the member unchanged. Text with a minus sign,
            ' such as "-5", is outside the UInteger range and ends up as 0.
            If intLength > 0 Then
                Try
                    ' CUInt throws on anything outside the UInteger range, for example "4294967296",
                    ' and the member is then set to 0.
                    pRetornoDatosMemoriaFiscal.uiMontoExentoFacturas = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoExentoFacturas = 0
                End Try
            End If
            ' Fields 6 to 32 repeat one layout in three blocks of nine positions: 6 to 14, 15 to
            ' 23 and 24 to 32. Each block has an exempt member followed by four amount and
            ' tax-amount pairs, filling the invoice, credit-note and debit-note members in turn.
            intResult = GetMessageField(strBuffer, intLength, 7)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas1 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas1 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 8)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas1 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas1 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 9)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas2 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas2 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 10)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas2 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas2 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 11)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas3 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas3 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 12)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas3 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas3 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 13)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas4 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas4 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 14)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas4 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas4 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 15)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoExentoNotasCredito = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoExentoNotasCredito = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 16)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito1 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito1 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 17)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito1 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito1 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 18)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito2 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito2 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 19)
            If intResult > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito2 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito2 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 20)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito3 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito3 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 21)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito3 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito3 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 22)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito4 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito4 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 23)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito4 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito4 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 24)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoExentoNotasDebito = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoExentoNotasDebito = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 25)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito1 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito1 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 26)
            If intResult > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito1 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito1 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 27)
            If intResult > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito2 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito2 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 28)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito2 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito2 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 29)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito3 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito3 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 30)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito3 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito3 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 31)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito4 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito4 = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 32)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito4 = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito4 = 0
                End Try
            End If
            ' Field 33 and fields 35 to 42 go through CInt instead of CUInt, so CInt itself
            ' accepts negative text such as "-5". Its Integer result is then converted implicitly
            ' to the member's type, which Option Strict Off permits. Field 34 returns to CUInt.
            intResult = GetMessageField(strBuffer, intLength, 33)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiCantidadDescuentos = CInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadDescuentos = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 34)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoDescuentos = CUInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoDescuentos = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 35)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiNumeroFacturaInicial = CInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiNumeroFacturaInicial = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 36)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiNumeroFacturaFinal = CInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiNumeroFacturaFinal = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 37)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiCantidadDocumentosAnulados = CInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadDocumentosAnulados = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 38)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiCantidadNotasCredito = CInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadNotasCredito = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 39)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiCantidadNotasDebito = CInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadNotasDebito = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 40)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiCantidadNoFiscales = CInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadNoFiscales = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 41)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiUltimaNotaCredito = CInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiUltimaNotaCredito = 0
                End Try
            End If
            intResult = GetMessageField(strBuffer, intLength, 42)
            If intLength > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiUltimaNotaDebito = CInt(Mid(strBuffer, 1, intLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiUltimaNotaDebito = 0
                End Try
            End If

            ' Success is reported from the communication error alone. The GetMessageField results
            ' are not folded into it, so a caller cannot tell from this value which fields were
            ' empty or were set to 0.
            InformacionJornadaFiscal = SUCCESS
        Else
            ' On a failed exchange no reply field is read, and pRetornoDatosMemoriaFiscal keeps
            ' the values from the last successful call. Callers need to check this return value
            ' before using those members.
            InformacionJornadaFiscal = intResult
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Sends "t", a type code and a start and end date. On success, it stores in
    ''' pRetornoIniciarReporte.uiCantidadRegistros the number read from the first reply field. The
    ''' date strings are passed through as given, with no parsing or format check here, so the
    ''' caller must supply them in the form the device expects.
    ''' </summary>
    Public Function IniciarReporteMfRangoFechas(ByVal bTipo As Byte, ByVal sFechaInicio As String, ByVal sFechaFin As String) As UInteger
        Dim intResult As UInteger
        Dim strBuffer As String
        Dim intLength As UInteger
        Dim strCommand As String

        Call PurgeMessage()

        strCommand = "t"
        intResult = AddMessageField(strCommand, 1)
        ' ToString gives the byte's decimal digits, so 3 becomes "3" and 10 becomes "10".
        strCommand = bTipo.ToString
        intResult = AddMessageField(strCommand, 1)
        ' Each date goes in as its own field with 8 as the second argument, where the command and
        ' type fields used 1. The outgoing field order is command, type, start date, end date.
        intResult = AddMessageField(sFechaInicio, 8)
        intResult = AddMessageField(sFechaFin, 8)

        ' The same unbounded BUSY poll as in InformacionJornadaFiscal follows, and
        ' GetLastCommError is read only after the poll ends.
        Call SendSerialMessage()
        Do
            intResult = GetCommunicationState()
        Loop Until intResult <> BUSY
        intResult = GetLastCommError()
        If intResult = SUCCESS Then
            ' Only the first reply field is read, into a fresh 20-space buffer, and its reported
            ' length decides how much of the buffer CInt sees.
            strBuffer = Space(20)
            intResult = GetMessageField(strBuffer, intLength, 1)
            ' The guard here tests GetMessageField's return value, and the conversion sits outside
            ' any Try block. Text that CInt cannot convert therefore raises an exception out of
            ' this function instead of storing 0. When the guard is not met, uiCantidadRegistros
            ' keeps its earlier value.
            If intResult > 0 Then pRetornoIniciarReporte.uiCantidadRegistros = CInt(Mid(strBuffer, 1, intLength))
            IniciarReporteMfRangoFechas = SUCCESS
        Else
            ' The communication error code is returned unchanged, and pRetornoIniciarReporte is
            ' not touched on this path.
            IniciarReporteMfRangoFechas = intResult
            Exit Function
        End If
    End Function

End Class
