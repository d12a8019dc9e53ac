' Sends three report commands over a serial link and copies the replies into the shared result
' structures pRetornoIniciarReporte and pRetornoDatosMemoriaFiscal. Each function follows the same
' cycle. It calls PurgeMessage, then adds a one-letter command ("u", "v" or "w") and any
' parameters with AddMessageField. It then calls SendSerialMessage, polls GetCommunicationState
' until it is no longer BUSY, and takes GetLastCommError as the outcome. Only when that outcome is
' SUCCESS are reply fields read, by position, with GetMessageField. The code keeps no record of
' which command was sent last, so the order of the three calls is left to the caller.
Partial Public Class CyteDexClass

#Region "VARIABLES PUBLICAS"

#End Region

#Region "PRIMITIVAS (ITEMS) REPORTE MEMORIA FISCAL"
    ''' <summary>
    ''' Sends "u" followed by usNumeroInicio and usNumeroFin as plain decimal text, with no padding.
    ''' Len of that text gives each field's length: 7 becomes "7" with length 1, and 1200 becomes
    ''' "1200" with length 4. Returns SUCCESS, or the error code from GetLastCommError.
    ''' </summary>
    Public Function IniciarReporteMfRangoCierresZ(ByVal usNumeroInicio As UInt16, ByVal usNumeroFin As UInt16) As UInt32
        Dim Respuesta As UInt32
        Dim CadenaRespuesta As String
        Dim lLength As UInteger

        PurgeMessage()

        ' Each AddMessageField result is stored in Respuesta and then overwritten before anything
        ' checks it, so a field that fails to add does not stop the send. The command letter must
        ' come first, then the start number, then the end number.
        Respuesta = AddMessageField("u", 1)
        Respuesta = AddMessageField(usNumeroInicio.ToString, Len(usNumeroInicio.ToString))
        Respuesta = AddMessageField(usNumeroFin.ToString, Len(usNumeroFin.ToString))

        SendSerialMessage()

        ' The loop polls with no delay and no timeout. It ends only when the state is something
        ' other than BUSY, so a link that stays busy blocks the calling thread here.
        Do
            Respuesta = GetCommunicationState()
        Loop While Respuesta = BUSY

        ' Any value other than SUCCESS is returned unchanged, and the result structure keeps
        ' whatever it held before.
        Respuesta = GetLastCommError()

        If Respuesta = SUCCESS Then

            ' The 20-space buffer is handed to GetMessageField, which sets lLength. Mid then keeps
            ' only the first lLength characters, dropping the rest of the buffer.
            CadenaRespuesta = Space(20)
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 1)
            ' A read result of 0 leaves uiCantidadRegistros at its previous value. This CInt is
            ' not inside a Try, so empty or non-numeric field text raises an exception out of this
            ' function instead of being stored as 0.
            If Respuesta > 0 Then
                pRetornoIniciarReporte.uiCantidadRegistros = CInt(Mid(CadenaRespuesta, 1, lLength))
            End If

            ' Respuesta is reset so the field read's result is not returned. The caller therefore
            ' sees SUCCESS whenever the exchange succeeded, even if field 1 could not be read.
            Respuesta = SUCCESS

        End If

        Return Respuesta
    End Function
    '------------------------------------------------------------------
    Public Function ObtenerDatosReporteMf() As UInt32
        ' Sends "v" alone and reads 40 reply fields at fixed positions. Field 1 is numeric and
        ' fields 2 to 5 are text. Fields 6 to 32 form three blocks of nine: an exempt amount, then
        ' four amount/tax pairs. Fields 33 to 40 hold counts, one amount and invoice numbers. The
        ' positions are hard-coded, so adding a field to the reply shifts every index after it.
        Dim Respuesta As UInt32
        Dim CadenaRespuesta As String
        Dim lLength As UInteger

        PurgeMessage()

        ' As in IniciarReporteMfRangoCierresZ, the AddMessageField result is overwritten without a
        ' check.
        Respuesta = AddMessageField("v", 1)

        SendSerialMessage()

        ' This poll also has no delay or timeout and holds the calling thread until the state
        ' leaves BUSY.
        Do
            Respuesta = GetCommunicationState()
        Loop While Respuesta = BUSY

        Respuesta = GetLastCommError()

        If Respuesta = SUCCESS Then

            ' The buffer is created once and reused for all 40 reads. Each value is cut to that
            ' read's lLength, so Mid does not pick up leftover characters from an earlier, longer
            ' field.
            CadenaRespuesta = Space(20)
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 1)
            If Respuesta > 0 Then
                Try
                    ' CUShort accepts at most 65535. A larger number, empty text or non-numeric
                    ' text leaves usNumeroZ at 0.
                    pRetornoDatosMemoriaFiscal.usNumeroZ = CUShort(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.usNumeroZ = 0
                End Try
            End If

            '------------------------------------------------------------------

            Respuesta = GetMessageField(CadenaRespuesta, lLength, 2)
            ' Fields 2 to 5 are copied as raw text, with no check of Respuesta and no conversion.
            ' Whatever CadenaRespuesta and lLength hold after each call is what gets stored.
            pRetornoDatosMemoriaFiscal.sFechaZ = Mid(CadenaRespuesta, 1, lLength)

            Respuesta = GetMessageField(CadenaRespuesta, lLength, 3)
            ' Field 3 goes to sHoraZ, paired with field 2 in sFechaZ. Fields 4 and 5 repeat the
            ' same date-then-time layout.
            pRetornoDatosMemoriaFiscal.sHoraZ = Mid(CadenaRespuesta, 1, lLength)

            '------------------------------------------------------------------

            Respuesta = GetMessageField(CadenaRespuesta, lLength, 4)
            pRetornoDatosMemoriaFiscal.sFechaInicioZ = Mid(CadenaRespuesta, 1, lLength)

            Respuesta = GetMessageField(CadenaRespuesta, lLength, 5)
            pRetornoDatosMemoriaFiscal.sHoraInicioZ = Mid(CadenaRespuesta, 1, lLength)

            '------------------------------------------------------------------

            Respuesta = GetMessageField(CadenaRespuesta, lLength, 6)
            ' Fields 6 to 40 all follow one pattern. The read result must be positive, and a value
            ' that does not convert (empty, non-numeric or out of the member's range) is stored as 0.
            If Respuesta > 0 Then
                Try
                    ' Worked example: reply text "150000" with lLength 6 gives Mid "150000", and
                    ' CUInt stores 150000. Text "4294967296", one above UInt32.MaxValue, overflows
                    ' and is caught.
                    pRetornoDatosMemoriaFiscal.uiMontoExentoFacturas = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoExentoFacturas = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 7)
            If Respuesta > 0 Then
                Try
                    ' Fields 7 to 14 alternate between uiMontoFacturasN and
                    ' uiMontoImpuestoFacturasN, for N from 1 to 4. The amount is in field 5 + 2N
                    ' and the tax in field 6 + 2N; for N = 3 these are fields 11 and 12.
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas1 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas1 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 8)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas1 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas1 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 9)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas2 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas2 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 10)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas2 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas2 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 11)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas3 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas3 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 12)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas3 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas3 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 13)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas4 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas4 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 14)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas4 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas4 = 0
                End Try
            End If

            '------------------------------------------------------------------

            Respuesta = GetMessageField(CadenaRespuesta, lLength, 15)
            If Respuesta > 0 Then
                Try
                    ' The credit-note block is the invoice block shifted by nine. The exempt
                    ' amount is in field 15, amount N in field 14 + 2N and tax N in field 15 + 2N;
                    ' for N = 2 these are fields 18 and 19.
                    pRetornoDatosMemoriaFiscal.uiMontoExentoNotasCredito = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoExentoNotasCredito = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 16)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito1 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito1 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 17)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito1 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito1 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 18)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito2 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito2 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 19)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito2 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito2 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 20)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito3 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito3 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 21)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito3 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito3 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 22)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito4 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito4 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 23)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito4 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito4 = 0
                End Try
            End If

            '------------------------------------------------------------------

            Respuesta = GetMessageField(CadenaRespuesta, lLength, 24)
            If Respuesta > 0 Then
                Try
                    ' The debit-note block is shifted by a further nine. The exempt amount is in
                    ' field 24, amount N in field 23 + 2N and tax N in field 24 + 2N; for N = 4
                    ' these are fields 31 and 32.
                    pRetornoDatosMemoriaFiscal.uiMontoExentoNotasDebito = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoExentoNotasDebito = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 25)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito1 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito1 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 26)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito1 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito1 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 27)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito2 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito2 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 28)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito2 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito2 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 29)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito3 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito3 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 30)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito3 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito3 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 31)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito4 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito4 = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 32)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito4 = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito4 = 0
                End Try
            End If

            '------------------------------------------------------------------

            Respuesta = GetMessageField(CadenaRespuesta, lLength, 33)
            If Respuesta > 0 Then
                Try
                    ' Fields 33 and 35 to 40 convert with CInt rather than CUInt, so the
                    ' conversion step allows the Integer range, -2147483648 to 2147483647. Text
                    ' outside that range fails and is stored as 0.
                    pRetornoDatosMemoriaFiscal.uiCantidadDescuentos = CInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadDescuentos = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 34)
            If Respuesta > 0 Then
                Try
                    ' Field 34 sits between the CInt fields but is converted with CUInt, like the
                    ' other amounts.
                    pRetornoDatosMemoriaFiscal.uiMontoDescuentos = CUInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoDescuentos = 0
                End Try
            End If

            '------------------------------------------------------------------

            Respuesta = GetMessageField(CadenaRespuesta, lLength, 35)
            If Respuesta > 0 Then
                Try
                    ' Fields 35 and 36 are converted separately. The code does not compare them,
                    ' so an initial number above the final number is stored as received.
                    pRetornoDatosMemoriaFiscal.uiNumeroFacturaInicial = CInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiNumeroFacturaInicial = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 36)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiNumeroFacturaFinal = CInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiNumeroFacturaFinal = 0
                End Try
            End If

            '------------------------------------------------------------------

            Respuesta = GetMessageField(CadenaRespuesta, lLength, 37)
            If Respuesta > 0 Then
                Try
                    ' Fields 37 to 40 are four separate counts, each converted with CInt in the
                    ' same way as field 33.
                    pRetornoDatosMemoriaFiscal.uiCantidadDocumentosAnulados = CInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadDocumentosAnulados = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 38)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiCantidadNotasCredito = CInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadNotasCredito = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 39)
            If Respuesta > 0 Then
                Try
                    pRetornoDatosMemoriaFiscal.uiCantidadNotasDebito = CInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadNotasDebito = 0
                End Try
            End If
            '-----
            Respuesta = GetMessageField(CadenaRespuesta, lLength, 40)
            If Respuesta > 0 Then
                Try
                    ' Field 40 is the last position read. Any further fields in the reply are
                    ' ignored.
                    pRetornoDatosMemoriaFiscal.uiCantidadNoFiscales = CInt(Mid(CadenaRespuesta, 1, lLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadNoFiscales = 0
                End Try
            End If

            '------------------------------------------------------------------

            Respuesta = SUCCESS

        End If

        ' Returns SUCCESS after any successful exchange, whatever the individual reads returned. A
        ' numeric field whose read returns 0 keeps its previous value, so the structure can mix
        ' values from this reply and earlier ones. After a communication error, no field is
        ' touched.
        Return Respuesta
    End Function
    '-------------------------------------------------------------------------------------
    Public Function FinalizarReporteMf() As UInt32
        ' Sends "w" with no parameters and reads no reply fields.
        Dim Respuesta As UInt32

        PurgeMessage()

        Respuesta = AddMessageField("w", 1)

        SendSerialMessage()

        ' The same open-ended busy poll as in the other two functions.
        Do
            Respuesta = GetCommunicationState()
        Loop While Respuesta = BUSY

        ' The communication result is returned as is, so SUCCESS here means only that the exchange
        ' finished without a communication error.
        Return GetLastCommError()
    End Function
    '-------------------------------------------------------------------------------------

#End Region

End Class
