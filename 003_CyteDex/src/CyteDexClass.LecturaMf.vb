Partial Public Class CyteDexClass

#Region "Declaraciones privadas"

#End Region

    ''' <summary>
    ''' Sends command Chr(162) and fills pRetornoDatosMemoriaFiscal from reply fields 1 to 40: Z
    ''' number, dates, totals per tax rate, discounts, invoice range and counters. Returns the
    ''' communication error, or 0.
    ''' </summary>
    Public Function ObtenerDatosLecturaMf() As UInteger
        ' Every command in this file starts with PurgeMessage before AddMessageField, so the
        ' fields added below form the whole outgoing message.
        PurgeMessage()

        Dim ulFieldLength As UInteger
        Dim ulRetVal As UInteger
        Dim sTemp As String

        '=================================================================
        '    A C C I O N   V M A X 2
        '=================================================================

        'A == Chr(162) = Lectura de Memoria Fiscal
        ulRetVal = AddMessageField(Chr(162), 1)

        'M E N S A J E      E N       S E R I E
        '=========================================================
        SendSerialMessage()

        '**********************************************************
        '    O B J E N O S   D E   V M A X 2
        '**********************************************************
        'Espera hasta que termine de transmitir
        Do
            ' Reply fields may be read only after this loop exits. While the state reads 2, the
            ' reply is not complete and GetLastCommError would not yet describe this command.
            ulRetVal = GetCommunicationState()
        Loop While ulRetVal = BUSY

        'Recibir mensaje  de retorno (ARRLMFFFFFFFFFFFFFFFFFFFFIIIIIIIIIIIIIIIIIIII)
        '************************************************************************************
        ulRetVal = GetLastCommError()
        ' Fields are parsed only when the last communication error is 0. Otherwise that error code
        ' is returned and the stored record is left exactly as it was.
        If ulRetVal = SUCCESS Then

            ' sTemp is reused as the buffer for every field below. Each parse keeps only the first
            ' ulFieldLength characters, so leftover characters from a longer earlier field never
            ' leak into a shorter one.
            sTemp = Space(20)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 1)

            'Obtener datos si los hubiera:
            '-----------------------------------------------------------------
            'RR: Numero de Z
            If (ulRetVal > 0) Then

                Try
                    ' CUShort accepts only 0 to 65535, so a Z number above 65535 or any
                    ' non-numeric text throws. The Catch then stores 0, which looks the same as a
                    ' real zero.
                    pRetornoDatosMemoriaFiscal.usNumeroZ = CUShort(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.usNumeroZ = 0
                End Try


            End If

            'AAAAAAAA: Fecha del primer documento en la memoria fiscal con el formato AAAAMMDD. ej : 20080821
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 2)
            ' The date and time fields are copied as raw text without checking ulRetVal or the
            ' format. With a field length of 0, Mid returns an empty string, and the expected
            ' shape is AAAAMMDD, e.g. 20080821.
            pRetornoDatosMemoriaFiscal.sFechaZ = Mid(sTemp, 1, ulFieldLength)

            'HHMMSS: Hora del primer documento en la memoria fiscal (tiempo local, 24 horas). ej : 133015
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 3)
            pRetornoDatosMemoriaFiscal.sHoraZ = Mid(sTemp, 1, ulFieldLength)

            'AAAAAAAA: Fecha del ultimo documento en la memoria fiscal con el formato AAAAMMDD. ej : 20080821
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 4)
            pRetornoDatosMemoriaFiscal.sFechaInicioZ = Mid(sTemp, 1, ulFieldLength)

            'HHMMSS: Hora del ultimo documento en la memoria fiscal (tiempo local, 24 horas). ej : 133015
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 5)
            pRetornoDatosMemoriaFiscal.sHoraInicioZ = Mid(sTemp, 1, ulFieldLength)

            'MMMMMMMMMMMMMM (M=Monto de facturas exentas) (field=6)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 6)
            ' When GetMessageField returns 0, the member keeps whatever an earlier call stored.
            ' Nothing in this method resets the record first, so a missing field silently reports
            ' stale data.
            If (ulRetVal > 0) Then
                Try
                    ' CUInt tops out at 4294967295, but these amount fields are 14 digits wide. A
                    ' value such as 00000012345678 parses to 12345678. Anything from 4294967296 up
                    ' throws, is caught, and is stored as 0, so an overflow cannot be told apart
                    ' from an empty total.
                    pRetornoDatosMemoriaFiscal.uiMontoExentoFacturas = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoExentoFacturas = 0
                End Try

            End If

            'MMMMMMMMMMMMMM (M= Monto de la tasa impositiva 1) (field=7)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 7)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas1 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas1 = 0
                End Try

            End If

            'MMMMMMMMMMMMMM (M= Monto de impuestos en facturas tasas 1) (Field=8)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 8)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas1 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas1 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de la tasa impositiva 2) (field=9)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 9)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas2 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas2 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de impuestos en facturas tasas 2) (Field=10)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 10)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas2 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas2 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de la tasa impositiva 3) (field=11)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 11)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas3 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas3 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de impuestos en facturas tasas 3) (Field=12)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 12)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas3 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas3 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de la tasa impositiva 4) (field=13)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 13)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas4 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoFacturas4 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de impuestos en facturas tasas 4) (Field=14)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 14)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas4 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoFacturas4 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de notas de credito exentas) (field=15)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 15)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoExentoNotasCredito = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoExentoNotasCredito = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de notas de credito tasa 1) (Field=16)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 16)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito1 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito1 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de  impuestos en notas de credito tasa 1) (field=17)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 17)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito1 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito1 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de notas de credito tasa 2) (Field=18)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 18)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito2 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito2 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de  impuestos en notas de credito tasa 2) (field=19)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 19)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito2 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito2 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de notas de credito tasa 3) (Field=20)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 20)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito3 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito3 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de  impuestos en notas de credito tasa 3) (field=21)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 21)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito3 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito3 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de notas de credito tasa 4) (Field=22)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 22)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito4 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasCredito4 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de  impuestos en notas de credito tasa 4) (field=23)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 23)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito4 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasCredito4 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de notas de debito exentas) (field=24)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 24)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoExentoNotasDebito = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoExentoNotasDebito = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de notas de debito tasa 1) (Field=25)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 25)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito1 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito1 = 0
                End Try
            End If


            'MMMMMMMMMMMMMM (M= Monto de  impuestos en notas de debito tasa 1) (field=26)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 26)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito1 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito1 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de notas de debito tasa 2) (Field=27)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 27)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito2 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito2 = 0
                End Try


            End If

            'MMMMMMMMMMMMMM (M= Monto de  impuestos en notas de debito tasa 2) (field=28)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 28)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito2 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito2 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de notas de debito tasa 3) (Field=29)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 29)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito3 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito3 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de  impuestos en notas de debito tasa 3) (field=30)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 30)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito3 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito3 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de notas de debito tasa 4) (Field=31)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 31)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito4 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoNotasDebito4 = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de  impuestos en notas de debito tasa 4) (field=32)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 32)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito4 = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoImpuestoNotasDebito4 = 0
                End Try
            End If

            'CCCC (C= Cantidad de descuentos) (Field=33)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 33)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiCantidadDescuentos = CInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadDescuentos = 0
                End Try
            End If

            'MMMMMMMMMMMMMM (M= Monto de  descuentos) (field=34)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 34)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiMontoDescuentos = CUInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiMontoDescuentos = 0
                End Try
            End If

            'AAAAAAAAAAAA (A= Primer numero de factura) (Field=35)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 35)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiNumeroFacturaInicial = CInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiNumeroFacturaInicial = 0
                End Try
            End If

            'AAAAAAAAAAAA (A= Ultimo numero de factura) (field=36)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 36)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiNumeroFacturaFinal = CInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiNumeroFacturaFinal = 0
                End Try
            End If

            'CCCCCCCCCCCCCC (C= Contador local de documentos anulados) (Field=37)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 37)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiCantidadDocumentosAnulados = CInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadDocumentosAnulados = 0
                End Try
            End If

            'CCCCCCCCCCCCCC (C= Contador  de notas de credito) (field=38)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 38)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiCantidadNotasCredito = CInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadNotasCredito = 0
                End Try
            End If

            'CCCCCCCCCCCCCC (C= Contador  de notas de debito) (Field=39)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 39)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiCantidadNotasDebito = CInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadNotasDebito = 0
                End Try
            End If
            'CCCCCCCCCCCCCC (C= Contador  de documentos no fiscales) (field=40)
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 40)
            If (ulRetVal > 0) Then
                Try
                    pRetornoDatosMemoriaFiscal.uiCantidadNoFiscales = CInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoDatosMemoriaFiscal.uiCantidadNoFiscales = 0
                End Try
            End If

            ' This reset discards the last GetMessageField result, so success means "communication
            ' error 0", even when some fields were missing or fell back to 0.
            ulRetVal = SUCCESS

        End If
        ' This is either the nonzero communication error from GetLastCommError, or 0 after all
        ' forty fields have been processed.
        Return ulRetVal
    End Function

    ''' <summary>
    ''' Sends Chr(163) to cancel the range read. No reply fields are read, and the result is the
    ''' communication error alone.
    ''' </summary>
    Public Function FinalizarLecturaMf() As UInteger

        PurgeMessage()

        Dim ulRetVal As UInteger

        '=================================================================
        '    A C C I O N   V M A X 2
        '=================================================================
        'C == Chr(163) = Cancelar Lectura de MF a través de Rango
        ulRetVal = AddMessageField(Chr(163), 1)


        'M E N S A J E      E N       S E R I E
        '=========================================================
        SendSerialMessage()


        '**********************************************************
        '    O B J E N O S   D E   V M A X 2
        '**********************************************************
        'Espera hasta que termine de transmitir
        Do
            ' The same wait as in the other commands. GetLastCommError is meaningful only once the
            ' state is no longer 2.
            ulRetVal = GetCommunicationState()
        Loop While ulRetVal = BUSY

        'Recibir mensaje  de retorno (IRDF)
        '************************************************************************************
        Return GetLastCommError()
    End Function

    ''' <summary>
    ''' Starts a fiscal memory read for a date range and stores the record count in
    ''' pRetornoIniciarReporte. Both dates are added as 8-character fields, matching the AAAAMMDD
    ''' form, e.g. 20080821.
    ''' </summary>
    Public Function IniciarLecturaMaRangoFechas(sFechaInicio As String, sFechaFin As String) As UInteger
        PurgeMessage()

        Dim ulFieldLength As UInteger
        Dim ulRetVal As UInteger
        Dim sTemp As String

        '=================================================================
        '    A C C I O N   V M A X 2
        '=================================================================

        'D = chr(164)
        ulRetVal = AddMessageField(Chr(164), 1)
        ' The AddMessageField results are overwritten without being checked, so a field the
        ' message layer rejects is only noticed through the later communication error.
        ulRetVal = AddMessageField(sFechaInicio, 8)
        ulRetVal = AddMessageField(sFechaFin, 8)

        '=================================================================
        '           M E N S A J E      E N       S E R I E
        '=================================================================
        SendSerialMessage()

        '***********************************************************
        '    O B J E N O S   D E   V M A X 2
        '***********************************************************
        'Espera hasta que termine de transmitir
        Do
            ' Reply field 1 may be read only after transmission ends, which is when the state
            ' leaves 2.
            ulRetVal = GetCommunicationState()
        Loop While ulRetVal = BUSY

        'Recibir mensaje  de retorno (RDF¦)
        '************************************************************************************
        ulRetVal = GetLastCommError()
        ' On a nonzero communication error the stored record count is left untouched and the error
        ' code is returned.
        If ulRetVal = SUCCESS Then

            'Obtener cantidad de registros
            '-----------------------------------------------------------------
            sTemp = Space(20)
            ' Only field 1 of the reply is read. Any other reply fields are ignored.
            ulRetVal = GetMessageField(sTemp, ulFieldLength, 1)
            ' Unlike ObtenerDatosLecturaMf, this tests the field length rather than the return
            ' value. An empty field leaves uiCantidadRegistros at its previous value.
            If (ulFieldLength > 0) Then
                Try
                    ' Text that is non-numeric or above 2147483647 throws and is stored as 0, so a
                    ' count of 0 does not prove the range is empty.
                    pRetornoIniciarReporte.uiCantidadRegistros = CInt(Mid(sTemp, 1, ulFieldLength))
                Catch ex As Exception
                    pRetornoIniciarReporte.uiCantidadRegistros = 0
                End Try
            End If

            ' Reset so that the result of GetMessageField is never returned. A caller only ever
            ' sees 0 or a communication error.
            ulRetVal = SUCCESS

        End If
        ' A return of 0 does not show that the count was parsed. Read uiCantidadRegistros with the
        ' fallbacks above in mind.
        Return ulRetVal
    End Function

End Class
