' Drives a fiscal printer document over a serial link, one command per method: open, item,
' subtotal, discount, payment, close, cancel and comment line. Each method clears the shared
' outgoing message, appends a one-character command code plus its parameters as text fields, sends
' it, and spins until the communication state leaves BUSY. The last communication error becomes
' the return value; on SUCCESS, most methods parse numeric reply fields into the matching pRetorno
' structure, which callers read afterwards. Cancel and comment parse no reply and only return the
' communication error.
Partial Public Class CyteDexClass
    ' Retorno de abrir documento fiscal
    ' Retorno de item documento fiscal
    ' Retorno de subtotal documento fiscal
    ' Retorno de descuento y recargos documento fiscal
    ' Retorno de pago documento fiscal
    ' Retorno de cerrar documento fiscal


#Region "Métodos del objeto"

    ' Implementa el método abrir documento fiscal
    Public Function AbrirCF(ByVal bTipo As Byte, _
                            ByVal sSucursal As String, _
                            ByVal sCaja As String, _
                            ByVal sRazonSocial As String, _
                            ByVal sRuc As String, _
                            ByVal usDv As UShort, _
                            ByVal sFacturaReferencia As String, _
                            ByVal sFechaReferencia As String, _
                            ByVal sSerialReferencia As String, _
                            ByVal usLogo As UShort) As UInteger

        ' Clears any fields left from the previous command, since every method builds its message
        ' into the same shared buffer.
        Call PurgeMessage()

        Dim szData As String
        Dim szField As String

        ' Command code for opening; each field length passed matches its text, so the receiver
        ' gets exactly these characters.
        szField = "@"
        AddMessageField(szField, 1)
        ' The declared length is 1, which matches the text only for values 0 to 9.
        szField = bTipo.ToString
        AddMessageField(szField, 1)
        AddMessageField(sSucursal, Len(sSucursal))
        AddMessageField(sCaja, Len(sCaja))
        AddMessageField(sRazonSocial, Len(sRazonSocial))
        AddMessageField(sRuc, Len(sRuc))
        ' Zero-padded to two digits, e.g. 7 becomes "07".
        szField = usDv.ToString("D2")
        AddMessageField(szField, 2)
        AddMessageField(sFacturaReferencia, Len(sFacturaReferencia))
        AddMessageField(sFechaReferencia, Len(sFechaReferencia))
        AddMessageField(sSerialReferencia, Len(sSerialReferencia))
        ' Zero-padded to three digits, e.g. 5 becomes "005".
        szField = usLogo.ToString("D3")
        AddMessageField(szField, 3)

        SendSerialMessage()
        ' Busy-wait with no delay; the calling thread is held until GetCommunicationState stops
        ' reporting BUSY.
        Do While GetCommunicationState() = BUSY
        Loop
        ' Any communication error is returned as is, and the reply fields are not read in that
        ' case.
        AbrirCF = GetLastCommError()
        If AbrirCF = SUCCESS Then
            Dim lFieldLength As UInteger
            ' Ten-character buffer for reading a reply field; only its first lFieldLength
            ' characters are parsed.
            szData = Space(10)
            AbrirCF = GetMessageField(szData, lFieldLength, 1)
            ' A zero-length field leaves the stored value from the previous call untouched.
            If lFieldLength > 0 Then
                Try
                    ' Text that is not numeric or is out of range throws, and the catch stores 0
                    ' instead.
                    Me.pRetornoAbrirCF.uiNumeroDocumento = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoAbrirCF.uiNumeroDocumento = 0
                End Try
            End If
            ' Once the communication succeeded, the method reports SUCCESS whatever
            ' GetMessageField returned.
            AbrirCF = SUCCESS
        End If

    End Function

    ' Implementa el método item documento fiscal
    Public Function ItemCF(ByVal usTipoItem As UShort, _
                           ByVal sDescripcionItem As String, _
                           ByVal sCodigoItem As String, _
                           ByVal uiCantidadItem As UInteger, _
                           ByVal sUnidades As String, _
                           ByVal uiPrecioItem As UInteger, _
                           ByVal bTipoImpuesto As Byte) As UInteger

        Call PurgeMessage()

        Dim szData As String
        Dim szField As String

        ' Command code for adding an item line.
        szField = "A"
        AddMessageField(szField, 1)
        szField = usTipoItem.ToString("D2")
        AddMessageField(szField, 2)
        AddMessageField(sDescripcionItem, Len(sDescripcionItem))
        AddMessageField(sCodigoItem, Len(sCodigoItem))
        ' Quantity is sent as plain decimal text of variable length, e.g. 1500 is sent as "1500"
        ' with length 4.
        szField = uiCantidadItem.ToString()
        AddMessageField(szField, Len(uiCantidadItem.ToString()))
        AddMessageField(sUnidades, Len(sUnidades))
        ' Price uses the same variable-length decimal text as the quantity.
        szField = uiPrecioItem.ToString()
        AddMessageField(szField, Len(uiPrecioItem.ToString()))
        ' Tax type is declared as one character, so only single-digit values fit that length.
        szField = bTipoImpuesto.ToString()
        AddMessageField(szField, 1)

        SendSerialMessage()
        Do While GetCommunicationState() = BUSY
        Loop
        ItemCF = GetLastCommError()
        If ItemCF = SUCCESS Then
            Dim lFieldLength As UInteger
            szData = Space(10)
            ItemCF = GetMessageField(szData, lFieldLength, 1)
            If lFieldLength > 0 Then
                Try
                    ' CShort throws for counts above 32767, and the catch then stores 0.
                    Me.pRetornoItemCF.usCantidadItems = CShort(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoItemCF.usCantidadItems = 0
                End Try
            End If
            ItemCF = SUCCESS
        End If

    End Function

    ' Implementa el método subtotal documento fiscal
    Public Function SubtotalCF(ByVal bModo As Byte) As UInteger

        Call PurgeMessage()

        Dim szData As String
        Dim szField As String

        ' Command code for subtotal; the mode byte is the only parameter and, like other
        ' one-character fields, fits only values 0 to 9.
        szField = "B"
        AddMessageField(szField, 1)
        szField = bModo.ToString
        AddMessageField(szField, 1)

        SendSerialMessage()
        Do While GetCommunicationState() = BUSY
        Loop
        SubtotalCF = GetLastCommError()
        If SubtotalCF = SUCCESS Then
            Dim lFieldLength As UInteger
            szData = Space(10)
            ' Reply field 1 is the exempt amount; fields 2 to 11 alternate sale amount and tax
            ' amount for slots 1 to 5, field 12 is the total and field 13 the item count.
            SubtotalCF = GetMessageField(szData, lFieldLength, 1)
            If lFieldLength > 0 Then
                Try
                    ' The same szData buffer is reused for all thirteen fields; each read takes
                    ' only its first lFieldLength characters.
                    Me.pRetornoSubtotalCF.uiMontoExento = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoSubtotalCF.uiMontoExento = 0
                End Try
            End If
            ' Field 2 holds the sale amount for slot 1; each later field follows the same
            ' parse-or-zero pattern.
            SubtotalCF = GetMessageField(szData, lFieldLength, 2)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoSubtotalCF.uiMontoVenta1 = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoSubtotalCF.uiMontoVenta1 = 0
                End Try
            End If
            SubtotalCF = GetMessageField(szData, lFieldLength, 3)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoSubtotalCF.uiMontoImpuesto1 = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoSubtotalCF.uiMontoImpuesto1 = 0
                End Try
            End If
            SubtotalCF = GetMessageField(szData, lFieldLength, 4)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoSubtotalCF.uiMontoVenta2 = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoSubtotalCF.uiMontoVenta2 = 0
                End Try
            End If
            SubtotalCF = GetMessageField(szData, lFieldLength, 5)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoSubtotalCF.uiMontoImpuesto2 = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoSubtotalCF.uiMontoImpuesto2 = 0
                End Try
            End If
            SubtotalCF = GetMessageField(szData, lFieldLength, 6)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoSubtotalCF.uiMontoVenta3 = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoSubtotalCF.uiMontoVenta3 = 0
                End Try
            End If
            SubtotalCF = GetMessageField(szData, lFieldLength, 7)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoSubtotalCF.uiMontoImpuesto3 = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoSubtotalCF.uiMontoImpuesto3 = 0
                End Try
            End If
            SubtotalCF = GetMessageField(szData, lFieldLength, 8)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoSubtotalCF.uiMontoVenta4 = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoSubtotalCF.uiMontoVenta4 = 0
                End Try
            End If
            SubtotalCF = GetMessageField(szData, lFieldLength, 9)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoSubtotalCF.uiMontoImpuesto4 = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoSubtotalCF.uiMontoImpuesto4 = 0
                End Try
            End If
            SubtotalCF = GetMessageField(szData, lFieldLength, 10)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoSubtotalCF.uiMontoVenta5 = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoSubtotalCF.uiMontoVenta5 = 0
                End Try
            End If
            SubtotalCF = GetMessageField(szData, lFieldLength, 11)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoSubtotalCF.uiMontoImpuesto5 = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoSubtotalCF.uiMontoImpuesto5 = 0
                End Try
            End If
            ' Field 12 holds the total amount.
            SubtotalCF = GetMessageField(szData, lFieldLength, 12)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoSubtotalCF.uiMontoTotal = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoSubtotalCF.uiMontoTotal = 0
                End Try
            End If
            SubtotalCF = GetMessageField(szData, lFieldLength, 13)
            If lFieldLength > 0 Then
                Try
                    ' The item count is parsed with CShort, so values above 32767 are stored as 0.
                    Me.pRetornoSubtotalCF.uiCantidadItems = CShort(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoSubtotalCF.uiCantidadItems = 0
                End Try
            End If
            ' Individual GetMessageField results are overwritten here, so a missing field only
            ' shows as an unchanged or zero value.
            SubtotalCF = SUCCESS
        End If

    End Function

    ' Implementa el método descuento documento fiscal
    Public Function DescuentoCF(ByVal bTipoDescuento As Byte, _
                                ByVal sDescripcionDescuento As String, _
                                ByVal usPorcentajeDescuento As UShort) As UInteger

        Call PurgeMessage()

        Dim szData As String
        Dim szField As String

        ' Command code for a discount or surcharge line.
        szField = "C"
        AddMessageField(szField, 1)
        szField = bTipoDescuento.ToString
        AddMessageField(szField, 1)
        AddMessageField(sDescripcionDescuento, Len(sDescripcionDescuento))
        ' At least two digits, but the length is taken from the text, so 5 goes as "05" and 100
        ' goes as "100" with length 3.
        szData = usPorcentajeDescuento.ToString("D2")
        AddMessageField(szData, Len(szData))

        SendSerialMessage()
        Do While GetCommunicationState() = BUSY
        Loop
        DescuentoCF = GetLastCommError()
        If DescuentoCF = SUCCESS Then
            Dim lFieldLength As UInteger
            szData = Space(10)
            ' The single reply field is the partial subtotal after the discount.
            DescuentoCF = GetMessageField(szData, lFieldLength, 1)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoDescuentoCF.uiSubtotalParcial = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoDescuentoCF.uiSubtotalParcial = 0
                End Try
            End If
            DescuentoCF = SUCCESS
        End If

    End Function

    ' Implementa el método pago documento fiscal
    Public Function PagoCF(ByVal bTipoPago As Byte, _
                           ByVal usFormaPago As UShort, _
                           ByVal sDescripcionPago As String, _
                           ByVal uiMontoPago As UInteger) As UInteger

        Call PurgeMessage()

        Dim szData As String
        Dim szField As String

        ' Command code for a payment line.
        szField = "D"
        AddMessageField(szField, 1)
        szField = bTipoPago.ToString
        AddMessageField(szField, 1)
        ' Payment form is zero-padded to two digits, e.g. 3 becomes "03".
        szField = usFormaPago.ToString("D2")
        AddMessageField(szField, 2)
        AddMessageField(sDescripcionPago, Len(sDescripcionPago))
        ' Amount is sent as unpadded decimal text whose length comes from the same conversion.
        szField = uiMontoPago.ToString()
        AddMessageField(szField, Len(uiMontoPago.ToString()))

        SendSerialMessage()
        Do While GetCommunicationState() = BUSY
        Loop
        PagoCF = GetLastCommError()
        If PagoCF = SUCCESS Then
            Dim lFieldLength As UInteger
            szData = Space(10)
            ' Reply field 1 is the amount still to be paid.
            PagoCF = GetMessageField(szData, lFieldLength, 1)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoPagoCF.uiMontoPorPagar = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoPagoCF.uiMontoPorPagar = 0
                End Try
            End If
            ' Reply field 2 is the change amount.
            PagoCF = GetMessageField(szData, lFieldLength, 2)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoPagoCF.uiMontoCambio = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoPagoCF.uiMontoCambio = 0
                End Try
            End If
            PagoCF = SUCCESS
        End If

    End Function

    ' Implementa el método cerrar documento fiscal
    Public Function CerrarCF() As UInteger

        Call PurgeMessage()

        Dim szData As String
        Dim szField As String

        ' Command code for closing; it carries no parameters.
        szField = "E"
        AddMessageField(szField, 1)

        SendSerialMessage()
        Do While GetCommunicationState() = BUSY
        Loop
        CerrarCF = GetLastCommError()
        If CerrarCF = SUCCESS Then
            Dim lFieldLength As UInteger
            szData = Space(10)
            ' Reply field 1 is the document number and field 2 the total amount.
            CerrarCF = GetMessageField(szData, lFieldLength, 1)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoCerrarCF.uiNumeroDocumento = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoCerrarCF.uiNumeroDocumento = 0
                End Try
            End If
            CerrarCF = GetMessageField(szData, lFieldLength, 2)
            If lFieldLength > 0 Then
                Try
                    Me.pRetornoCerrarCF.uiMontoTotal = CInt(Mid(szData, 1, lFieldLength))
                Catch ex As Exception
                    Me.pRetornoCerrarCF.uiMontoTotal = 0
                End Try
            End If
            CerrarCF = SUCCESS
        End If

    End Function

    ' Implementa el método cancelar documento fiscal
    Public Function CancelarCF() As UInteger

        Call PurgeMessage()

        Dim szField As String

        ' Command code for cancelling; no reply fields are read.
        szField = "F"
        AddMessageField(szField, 1)

        SendSerialMessage()
        Do While GetCommunicationState() = BUSY
        Loop
        ' The only result is the communication error code.
        CancelarCF = GetLastCommError()

    End Function

    ' Implementa el método comentario documento fiscal
    Public Function ComentarioCF(ByVal sLinea As String, _
                                 Optional ByVal bAtributo As Byte = 0, _
                                 Optional ByVal bTipo As Byte = 0, _
                                 Optional ByVal bAncho As Byte = 0, _
                                 Optional ByVal bAlto As Byte = 0) As UInteger

        Call PurgeMessage()

        Dim szField As String

        ' Command code for a comment line.
        szField = "J"
        AddMessageField(szField, 1)
        'Si viene el tag atributo
        If bAtributo <> 0 Then
            'Si es formato necesito toda la información
            If bAtributo = vCodigoBarra Then
                ' Six elements, indexes 0 to 5: escape, attribute, type, width, height and the
                ' text.
                Dim szTemp(5) As String
                szTemp(0) = Chr(27)
                szTemp(1) = Chr(bAtributo)
                szTemp(2) = Chr(bTipo)
                szTemp(3) = Chr(bAncho)
                szTemp(4) = Chr(bAlto)
                szTemp(5) = sLinea
                ' For barcode lines, five control characters precede the text, so a five-character
                ' text becomes a ten-character field.
                sLinea = String.Concat(szTemp)
            Else
                ' Any other nonzero attribute adds only escape and attribute before the text; the
                ' type, width and height arguments are ignored.
                sLinea = String.Concat(Chr(27), Chr(bAtributo), sLinea)
            End If

        End If
        ' Length is taken after the prefix is added, so the control characters are counted; with
        ' attribute 0 the text is sent unchanged.
        AddMessageField(sLinea, Len(sLinea))

        SendSerialMessage()
        Do While GetCommunicationState() = BUSY
        Loop
        ' The communication error is returned directly, and no reply fields are parsed.
        ComentarioCF = GetLastCommError()

    End Function

#End Region

End Class
