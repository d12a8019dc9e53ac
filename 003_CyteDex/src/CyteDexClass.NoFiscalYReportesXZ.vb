' Sends single-character commands over the serial link and, for some of them, copies reply fields
' into shared result structures. Every public function follows the same sequence: PurgeMessage,
' AddMessageField with the command code (plus one text field in LineaCNF), SendSerialMessage, a
' busy-wait on GetCommunicationState, then GetLastCommError. Only when that error is SUCCESS do
' InformacionCF, CerrarCNF and ReporteZ read reply fields into pRetornoDatosMaestroTransacciones,
' pRetornoCerrarCNF and pRetornoReporteZ, which callers read after the call returns. Nothing here
' enforces an order between AbrirCNF, LineaCNF and CerrarCNF.
Imports System


Partial Public Class CyteDexClass


    ''' <summary>
    ''' Sends command K and, on success, unpacks 21 reply fields by position into
    ''' pRetornoDatosMaestroTransacciones. Returns GetLastCommError's code on failure and SUCCESS
    ''' otherwise, whatever the individual GetMessageField calls returned, because n is overwritten
    ''' at the end.
    ''' </summary>
    Public Function InformacionCF() As UInt32
        Dim nW As UInt32
        Dim n As UInt32
        Dim sRet As String
        Dim nError As Exception
        ' The command is one character, sent as the first message field with a length of 1.
        Dim sCommandCode As String = "K"

        ' PurgeMessage runs before any field is added, so the message is built starting from the
        ' command code.
        PurgeMessage()
        n = AddMessageField(sCommandCode, 1)
        SendSerialMessage()
        ' Polls until the state leaves BUSY; the calling thread is held here for the whole
        ' exchange, and GetLastCommError is read only after this loop ends.
        Do
            n = GetCommunicationState()
        Loop While (n = BUSY)
        n = GetLastCommError()
        If (n = SUCCESS) Then
            ' The same 150-character buffer is passed to every GetMessageField call; only its
            ' first nW characters are taken as the field's text, so anything beyond nW from a
            ' longer earlier field is ignored.
            sRet = Space(150)
            n = GetMessageField(sRet, nW, 1)
            ' Numeric fields are converted only when non-empty; with nW = 0 the member keeps
            ' whatever it held from a previous call instead of being reset. Text that fails
            ' conversion stores 0: "12A" throws and yields 0, while "0012" yields 12.
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.usTipoDocumento = CType(Mid(sRet, 1, nW), Int16)
                Catch nError
                    pRetornoDatosMaestroTransacciones.usTipoDocumento = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 2)
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumento = CInt(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumento = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 3)
            ' Text fields are copied without the nW check, so an empty field becomes an empty
            ' string.
            pRetornoDatosMaestroTransacciones.sFechaDocumento = Mid(sRet, 1, nW)
            n = GetMessageField(sRet, nW, 4)
            pRetornoDatosMaestroTransacciones.sHoraDocumento = Mid(sRet, 1, nW)
            n = GetMessageField(sRet, nW, 5)
            pRetornoDatosMaestroTransacciones.sRucComprador = Mid(sRet, 1, nW)
            n = GetMessageField(sRet, nW, 6)
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.usDvComprador = CType(Mid(sRet, 1, nW), Int16)
                Catch nError
                    pRetornoDatosMaestroTransacciones.usDvComprador = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 7)
            pRetornoDatosMaestroTransacciones.sNombreComprador = Mid(sRet, 1, nW)
            n = GetMessageField(sRet, nW, 8)
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoExento = CInt(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoDatosMaestroTransacciones.uiMontoExento = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 9)
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta1 = CInt(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoDatosMaestroTransacciones.uiMontoVenta1 = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 10)
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto1 = CInt(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto1 = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 11)
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta2 = CInt(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoDatosMaestroTransacciones.uiMontoVenta2 = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 12)
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto2 = CInt(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto2 = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 13)
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta3 = CInt(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoDatosMaestroTransacciones.uiMontoVenta3 = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 14)
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto3 = CInt(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto3 = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 15)
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoVenta4 = CInt(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoDatosMaestroTransacciones.uiMontoVenta4 = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 16)
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto4 = CInt(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoDatosMaestroTransacciones.uiMontoImpuesto4 = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 17)
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.uiMontoDescuento = CInt(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoDatosMaestroTransacciones.uiMontoDescuento = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 18)
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.usCantidadItems = CType(Mid(sRet, 1, nW), Int16)
                Catch nError
                    pRetornoDatosMaestroTransacciones.usCantidadItems = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 19)
            If (nW > 0) Then
                Try
                    ' CByte accepts only 0 to 255; a reply such as "300" overflows, lands in the
                    ' Catch and stores 0.
                    pRetornoDatosMaestroTransacciones.bIndicadorAnulacion = CByte(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoDatosMaestroTransacciones.bIndicadorAnulacion = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 20)
            If (nW > 0) Then
                Try
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumentoReferencia = CInt(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoDatosMaestroTransacciones.uiNumeroDocumentoReferencia = 0
                End Try
            End If
            n = GetMessageField(sRet, nW, 21)
            pRetornoDatosMaestroTransacciones.sSerialReferencia = Mid(sRet, 1, nW)
            ' Forces SUCCESS once the transport succeeded, discarding the last GetMessageField
            ' status.
            n = SUCCESS
        End If


        Return n
    End Function


    ''' <summary>
    ''' Sends command ` with no parameters and returns the transport status; no reply field is read.
    ''' </summary>
    Public Function AbrirCNF() As UInt32
        Dim n As UInt32
        Dim sCommandCode As String = "`"
        PurgeMessage()
        n = AddMessageField(sCommandCode, 1)
        SendSerialMessage()
        Do
            n = GetCommunicationState()
        Loop While (n = BUSY)
        n = GetLastCommError()
        Return n
    End Function

    ''' <summary>
    ''' Sends command a with one text field. A nonzero bAtributo prefixes ESC plus the attribute
    ''' byte; when it equals vCodigoBarra, the type, width and height bytes follow as well. With the
    ''' defaults of 0, the text is sent unchanged.
    ''' </summary>
    Public Function LineaCNF(ByVal sLinea As String, Optional ByVal bAtributo As Byte = 0, Optional ByVal bTipo As Byte = 0, Optional ByVal bAncho As Byte = 0, Optional ByVal bAlto As Byte = 0) As UInt32
        Dim n As UInt32
        Dim sCommandCode As String = "a"

        PurgeMessage()
        n = AddMessageField(sCommandCode, 1)
        If (bAtributo <> 0) Then
            If (bAtributo = vCodigoBarra) Then
                ' For bAtributo = vCodigoBarra and sLinea "123", the field becomes ESC, attribute,
                ' bTipo, bAncho, bAlto, then "123": eight characters in all.
                sLinea = Chr(27) & Chr(bAtributo) & Chr(bTipo) & Chr(bAncho) & Chr(bAlto) & sLinea
            Else
                sLinea = Chr(27) & Chr(bAtributo) & sLinea
            End If
        End If


        ' Len is taken after the prefix is added, so the declared field length includes the
        ' control bytes.
        n = AddMessageField(sLinea, Len(sLinea))
        SendSerialMessage()
        Do
            n = GetCommunicationState()
        Loop While (n = BUSY)
        n = GetLastCommError()
        Return n
    End Function

    ''' <summary>
    ''' Sends command b and, on transport success, reads the first reply field through a
    ''' 10-character buffer into pRetornoCerrarCNF.uiNumeroDocumento; text that fails CInt stores 0.
    ''' </summary>
    Public Function CerrarCNF() As UInt32
        Dim nW As UInt32
        Dim n As UInt32
        Dim sRet As String
        Dim nError As Exception
        Dim sCommandCode As String = "b"


        PurgeMessage()
        n = AddMessageField(sCommandCode, 1)
        SendSerialMessage()
        Do
            n = GetCommunicationState()
        Loop While (n = BUSY)
        n = GetLastCommError()
        If (n = SUCCESS) Then
            sRet = Space(10)
            n = GetMessageField(sRet, nW, 1)
            If (n > 0) Then
                Try
                    pRetornoCerrarCNF.uiNumeroDocumento = CInt(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoCerrarCNF.uiNumeroDocumento = 0
                End Try
            End If
            ' As in InformacionCF, reports SUCCESS once the transport succeeded, whatever
            ' GetMessageField returned.
            n = SUCCESS
        End If


        Return n
    End Function

    ''' <summary>
    ''' Sends command p and, on transport success, stores the first reply field as
    ''' pRetornoReporteZ.uiNumeroReporte; text that cannot be parsed stores 0, and the function
    ''' still returns SUCCESS.
    ''' </summary>
    Public Function ReporteZ() As UInt32
        Dim nW As UInt32
        Dim n As UInt32
        Dim sRet As String
        Dim nError As Exception
        Dim sCommandCode As String = "p"

        PurgeMessage()
        n = AddMessageField(sCommandCode, 1)
        SendSerialMessage()
        Do
            n = GetCommunicationState()
        Loop While (n = BUSY)
        n = GetLastCommError()
        If (n = SUCCESS) Then
            ' Ten characters are reserved for the reply; only the first nW of them are converted.
            sRet = Space(10)
            n = GetMessageField(sRet, nW, 1)
            If (n > 0) Then
                Try
                    pRetornoReporteZ.uiNumeroReporte = CInt(Mid(sRet, 1, nW))
                Catch nError
                    pRetornoReporteZ.uiNumeroReporte = 0
                End Try
            End If
            n = SUCCESS
        End If


        Return n
    End Function

    ''' <summary>
    ''' Sends command q and returns only the transport status; unlike ReporteZ, it reads no reply
    ''' field and updates no shared structure.
    ''' </summary>
    Public Function ReporteX() As UInt32
        Dim n As UInt32
        Dim sCommandCode As String = "q"

        PurgeMessage()
        n = AddMessageField(sCommandCode, 1)
        SendSerialMessage()
        Do
            n = GetCommunicationState()
        Loop While (n = BUSY)
        n = GetLastCommError()
        Return n
    End Function

End Class
