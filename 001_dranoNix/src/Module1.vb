' Runs a batch of printer commands read from a text file and writes one answer line for each
' command handled. Main first checks the framework through Fenvalix. It then takes the serial port
' and input file name either from two command-line arguments or from the first lines of
' config.dat, together with a debug flag and the base folder sRuta. Next it opens the port at 9600
' baud, reads sRuta\infiles\<name> line by line and turns each "<NAME,arg,...>" line into one
' Fenvalix call. Each result goes to sRuta\outfiles\OUT_<name> as "<NAME,OK,payload>" or
' "<NAME,ERROR>". Every printer call, from AbrirPuerto to CerrarPuerto, goes through the single
' Fenvalix instance, and each successful call is followed by reading that call's Retorno property
' to build the answer.
Imports System.IO
Imports CyteDex
Module Module1
    ''' <summary>
    ''' The two version parts and the country code are printed together at start, as "ValbeVio
    ''' v1.03.591" followed by the library version string. APP_VERSION_L is text, so its leading
    ''' zero is kept.
    ''' </summary>
    Private Const APP_VERSION_H As String = "1"
    Private Const APP_VERSION_L As String = "03"
    Private Const APP_NAME As String = "dranoNix.exe"

    Private Const APP_COUNTRY_CODE As String = "591"

    ''' <summary>
    ''' Holds the port name as "COM" plus digits, such as "COM3". It stays empty unless the argument
    ''' or config line passes its check, and an empty value stops the run before the port is opened.
    ''' Only the characters after the first three are later turned into the port number.
    ''' </summary>
    Private sPort As String = ""
    ''' <summary>
    ''' Holds only the input file name, uppercased and ending in .TXT. The folder comes from sRuta,
    ''' and the answer file reuses the same name with an OUT_ prefix, so "VENTA.TXT" is read from
    ''' .\infiles\VENTA.TXT and answered in .\outfiles\OUT_VENTA.TXT.
    ''' </summary>
    Private sInFile As String = ""
    ''' <summary>
    ''' Is 1 only when config.dat's third line is "&lt;DEBUG,Y...&gt;", and then Main waits for
    ''' console input before returning. In every other case it stays 0, and argument mode also sets
    ''' 0 explicitly.
    ''' </summary>
    Private bDebug As Byte

    ''' <summary>
    ''' This is the base folder holding infiles and outfiles: "." when started with arguments, and
    ''' from config.dat's RUTA line otherwise, "." when the fourth line is absent or not a RUTA line.
    ''' </summary>
    Private sRuta As String

    ''' <summary>
    ''' The one library object for the whole run. The version check, opening and closing the port
    ''' and every command go through it. After a call returns 0, the matching Retorno property on it
    ''' is read to build the answer.
    ''' </summary>
    Private Fenvalix As New CyteDexClass

    ''' <summary>
    ''' Runs three stages that must come in this order: the framework check, loading sPort, sInFile,
    ''' bDebug and sRuta, and the command loop between opening and closing the port. A parameter
    ''' that cannot be read ends the loop early, but the files and port are still closed the normal
    ''' way. Other exceptions raised once the settings are loaded go to the outer Catch, which
    ''' closes whatever is open.
    ''' </summary>
    Sub Main()
        Dim args() As String
        Dim srFile As StreamReader = Nothing
        Dim swOutFile As StreamWriter = Nothing

        ' sData is reused for several things in turn: each config line, then each input line, and
        ' finally the answer payload that replaces the input line when a command succeeds.
        Dim sData As String
        ' Holds the command name between '<' and the first comma. It is reused verbatim in the
        ' answer line, so the answer echoes the name exactly as the input spelled it.
        Dim sCommand As String
        Dim iEnd As Integer
        ' iNext and iEnd are zero-based indexes into the current line. iNext points at the first
        ' character of the field being read, and iEnd at the comma or '>' that ends it. Each field
        ' step moves iNext to iEnd + 1, so fields are read strictly left to right.
        Dim iNext As Integer

        ' Receives each Fenvalix result, and 0 means success throughout. The Case Else branch sets
        ' it to 1, so an unknown command is answered as an error.
        Dim iReturn As UInt32

        ' Port number taken from the digits of sPort, for example 3 from "COM3" or 12 from
        ' "COM12".
        Dim usPort As UInt16
        ' GetCommandLineArgs puts the program path at index 0, so a Length of 3 means exactly two
        ' user arguments: port first, then input file.
        args = System.Environment.GetCommandLineArgs

        Dim sVersion As String
        sVersion = ""
        ' sVersion starts empty and is passed to GetVersion. The value it holds afterwards is what
        ' VersionNetFrameWork tests and what the start line prints. When that test returns False,
        ' no setting is read and only the framework message is shown.
        Fenvalix.GetVersion(sVersion)
        If Fenvalix.VersionNetFrameWork(sVersion) Then
            Console.WriteLine("ValbeVio v" & APP_VERSION_H & "." & APP_VERSION_L & "." & APP_COUNTRY_CODE & " " & sVersion)

            ' With exactly two arguments, the settings come from the command line and config.dat
            ' is not read at all. With any other count, including none or three, config.dat in the
            ' current folder is used.
            If args.Length = 3 Then
                Console.WriteLine("Arguments: " & args(1) & " " & args(2))
                sData = Microsoft.VisualBasic.Trim(args(1)).ToUpper
                ' A value that does not start with COM is ignored and the port stays empty. The
                ' same applies to an input file that does not end in .TXT. Both values are
                ' uppercased, so the answer file name comes out uppercase too.
                If Mid(sData, 1, 3) = "COM" Then
                    sPort = sData
                End If
                sData = Microsoft.VisualBasic.Trim(args(2)).ToUpper
                If Microsoft.VisualBasic.Right(sData, 4) = ".TXT" Then
                    sInFile = sData
                End If
                ' Argument mode never pauses at the end and always uses the current folder as the
                ' base, so infiles and outfiles must sit under the folder the program is started
                ' from.
                bDebug = 0
                sRuta = "."
            Else
                ' config.dat is read by position, one setting per line: port, input file, debug
                ' flag and base folder. Each is wrapped in angle brackets, such as "<COM3>",
                ' "<VENTA.TXT>", "<DEBUG,Y>" and "<RUTA,C:\POS>". A line that fails its check
                ' leaves that setting at its default. A missing line reads as Nothing, which Trim
                ' turns into an empty string that fails the bracket test. This open runs before
                ' the Try further down, so an exception from it is not handled there.
                srFile = New StreamReader("config.dat")

                sData = srFile.ReadLine
                sData = Microsoft.VisualBasic.Trim(sData).ToUpper
                If (sData.StartsWith("<") And sData.EndsWith(">")) Then
                    ' Mid is one-based. For "<COM3>", which has length 6, Mid from position 2 for
                    ' 4 characters strips both brackets and gives "COM3".
                    If Mid(sData, 2, 3) = "COM" Then
                        sPort = Mid(sData, 2, Len(sData) - 2)
                    End If
                End If

                sData = srFile.ReadLine
                sData = Microsoft.VisualBasic.Trim(sData).ToUpper
                If (sData.StartsWith("<") And sData.EndsWith(">")) Then
                    ' The check looks at the last five characters, so the closing bracket is
                    ' included. "<VENTA.TXT>" passes and gives "VENTA.TXT" once the brackets are
                    ' stripped the same way as the port.
                    If Microsoft.VisualBasic.Right(sData, 5) = ".TXT>" Then
                        sInFile = Mid(sData, 2, Len(sData) - 2)
                    End If
                End If

                sData = srFile.ReadLine
                sData = Microsoft.VisualBasic.Trim(sData).ToUpper
                If (sData.StartsWith("<") And sData.EndsWith(">")) Then
                    ' sData(7) is zero-based, so it is the first character after the
                    ' seven-character "<DEBUG,". "<DEBUG,Y>" sets 1, and "<DEBUG,N>" or any other
                    ' letter sets 0. A third line that is not a DEBUG line leaves bDebug at its
                    ' default 0.
                    If Microsoft.VisualBasic.Left(sData, 7) = "<DEBUG," Then
                        If sData(7) = "Y" Then
                            bDebug = 1
                        Else
                            bDebug = 0
                        End If
                    End If
                End If

                sData = srFile.ReadLine
                sData = Microsoft.VisualBasic.Trim(sData).ToUpper
                If (sData.StartsWith("<") And sData.EndsWith(">")) Then
                    If Microsoft.VisualBasic.Left(sData, 6) = "<RUTA," Then
                        ' Mid from position 7 skips "<RUTA," and takes Len - 7 characters,
                        ' dropping the closing bracket. "<RUTA,C:\POS>" has 13 characters and
                        ' yields the 6 characters "C:\POS". No trailing backslash is wanted,
                        ' because the paths built later add their own.
                        sRuta = Mid(sData, 7, Len(sData) - 7)
                    Else
                        sRuta = "."
                    End If
                Else
                    sRuta = "."
                End If

                ' config.dat is closed before the port is touched, and srFile is then reused for
                ' the input file.
                srFile.Close()
            End If

            ' Both settings are echoed even when empty, which shows which one was rejected before
            ' the "Argumentos inválidos" message.
            Console.WriteLine("Puerto: " & sPort)
            Console.WriteLine("Entrada: " & sInFile)
            Try
                ' Both a port and an input file are required. And evaluates both sides here, which
                ' does no harm since both are plain length tests.
                If sPort.Length > 0 And sInFile.Length > 0 Then
                    ' Right with Len - 3 drops the "COM" prefix, so "COM12" gives "12" and port
                    ' 12. Non-digit text after COM makes CShort throw, and the outer Catch handles
                    ' it before any port is opened.
                    usPort = CShort(Microsoft.VisualBasic.Right(sPort, Len(sPort) - 3))
                    ' A nonzero result means the port did not open. In that case no file is opened
                    ' or created, and only the "No se puede abrir el puerto" line is printed.
                    iReturn = Fenvalix.AbrirPuerto(usPort, CyteDexClass.vBaud_9600)
                    If iReturn = 0 Then
                        ' The input file must already exist under sRuta\infiles. The writer
                        ' creates or overwrites OUT_<name> under sRuta\outfiles, a folder that
                        ' must also exist. If either open throws, the outer Catch takes over and
                        ' closes the port again.
                        srFile = New StreamReader(sRuta & "\infiles\" & sInFile)
                        swOutFile = New StreamWriter(sRuta & "\outfiles\OUT_" & sInFile)
                        ' The loop keeps no record of which document is open between lines. It
                        ' sends commands in file order, and each answer reflects only that
                        ' command's own result.
                        Do Until srFile.EndOfStream
                            sData = srFile.ReadLine
                            ' Lines are used as read, without trimming. A line with leading or
                            ' trailing spaces therefore fails this test and, like a blank line, is
                            ' skipped with no answer line written.
                            If (sData.StartsWith("<") And sData.EndsWith(">")) Then
                                ' The name ends at the first comma, or at the closing bracket for
                                ' commands without parameters. "<ABRIR_CF,1,...>" has its comma at
                                ' index 9, and Mid from position 2 for 8 characters gives
                                ' "ABRIR_CF". "<REPORTE_X>" has no comma, so iNext becomes 10, the
                                ' index of '>', and Mid takes the 9 characters "REPORTE_X".
                                iNext = sData.IndexOf(",")
                                If iNext < 0 Then
                                    iNext = Len(sData) - 1
                                End If
                                sCommand = Mid(sData, 2, iNext - 1)
                                Console.WriteLine(sCommand)
                                Select Case sCommand
                                    ' Expects ten fields after the name, in the order TIPO,
                                    ' SUCURSAL, CAJA, RAZON SOCIAL, RUC, DV, FACTURA REFERENCIA,
                                    ' FECHA REFERENCIA, SERIAL REFERENCIA and LOGO, for example
                                    ' "<ABRIR_CF,1,01,02,NOMBRE,123,5,,,,0>". Any field that
                                    ' cannot be read stops the whole run at once, and this command
                                    ' gets no answer line.
                                    Case "ABRIR_CF"
                                        Dim btTipo As Byte
                                        Dim sSucursal As String
                                        Dim sCaja As String
                                        Dim sRazonSocial As String
                                        Dim sRuc As String
                                        Dim usDv As UInt16
                                        Dim sFacRef As String
                                        Dim sFechaRef As String
                                        Dim sSerialRef As String
                                        Dim usLogo As UInt16

                                        ' iNext was left on the comma after the name, so adding 1
                                        ' moves it to the first parameter character. TIPO is read
                                        ' as one character only: AscW('1') - 48 is 1, a letter
                                        ' such as 'A' gives 17 and is still accepted, and a
                                        ' character below '0' gives a negative number that CByte
                                        ' rejects. Characters after the first, up to the comma,
                                        ' are skipped. A bare "<ABRIR_CF>" puts iNext past the
                                        ' end, so the index throws and the run ends.
                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            btTipo = CByte(AscW(sData(iNext)) - 48)
                                            Console.WriteLine("1 TIPO: " & btTipo.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 TIPO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            ' iNext is the zero-based start of the field and
                                            ' iEnd is the zero-based index of the comma that
                                            ' ends it. Mid is one-based, so it starts at iNext + 1
                                            ' and takes iEnd - iNext characters. When the
                                            ' comma is missing, IndexOf returns -1, the length
                                            ' goes negative, Mid throws and the Catch ends the
                                            ' run. A middle field therefore cannot contain a
                                            ' comma, and ",," gives an empty string.
                                            sSucursal = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("2 SUCURSAL: " & sSucursal)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("2 SUCURSAL: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            sCaja = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("3 CAJA: " & sCaja)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("3 CAJA: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            ' Like every middle text field, the RAZON SOCIAL
                                            ' cannot hold a comma. A name such as "PEREZ, JUAN"
                                            ' would be split, RUC would receive " JUAN", and every
                                            ' later field would shift one place.
                                            sRazonSocial = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("4 RAZON SOCIAL: " & sRazonSocial)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("4 RAZON SOCIAL: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            ' RUC is kept as text, so leading zeros and any
                                            ' separators in it are passed to AbrirCF unchanged.
                                            sRuc = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("5 RUC: " & sRuc)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("5 RUC: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            ' DV must be whole-number text. CShort throws on empty
                                            ' or non-numeric text, which ends the run. The D2
                                            ' format only affects the console echo, so 5 prints as
                                            ' "05".
                                            usDv = CShort(Mid(sData, iNext + 1, iEnd - iNext))
                                            Console.WriteLine("6 DV: " & usDv.ToString("D2"))
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("6 DV: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            ' The three reference fields are plain text and may be
                                            ' empty, as in ",,,". Nothing here ties them to the
                                            ' TIPO value.
                                            sFacRef = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("7 FACTURA REFERENCIA: " & sFacRef)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("7 FACTURA REFERENCIA: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            sFechaRef = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("8 FECHA REFERENCIA: " & sFechaRef)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("8 FECHA REFERENCIA: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            sSerialRef = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("9 SERIAL REFERENCIA: " & sSerialRef)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("9 SERIAL REFERENCIA: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            ' The last field ends at the closing bracket rather
                                            ' than a comma, so for "...,0>" iEnd is the index of
                                            ' '>' and the logo text is "0". D3 only pads the
                                            ' console echo, so 5 prints as "005".
                                            usLogo = CShort(Mid(sData, iNext + 1, iEnd - iNext))
                                            Console.WriteLine("10 Logo: " & usLogo.ToString("D3"))
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("10 Logo: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try

                                        ' AbrirCF is reached only after all ten fields have been
                                        ' read. On success the payload is the document number from
                                        ' RetornoAbrirCF padded to eight digits, so 42 gives
                                        ' "<ABRIR_CF,OK,00000042>". On failure sData still holds
                                        ' the input line, but the error branch never writes it.
                                        iReturn = Fenvalix.AbrirCF(btTipo, sSucursal, sCaja, sRazonSocial, sRuc, usDv, sFacRef, sFechaRef, sSerialRef, usLogo)
                                        If iReturn = 0 Then
                                            sData = Fenvalix.RetornoAbrirCF.uiNumeroDocumento.ToString("D8")
                                        End If

                                    ' Expects seven fields: TIPO ITEM, DESCRIPCION ITEM, CODIGO
                                    ' ITEM, CANTIDAD, UNIDADES, PRECIO UNITARIO and TIPO IMPUESTO,
                                    ' as in "<ITEM_CF,1,PAN,001,2000,UN,1500,1>". Text fields
                                    ' cannot contain commas, because each one ends at the next
                                    ' comma.
                                    Case "ITEM_CF"
                                        Dim usTipoItem As UInt16
                                        Dim sDescrItem As String
                                        Dim sCodigoItem As String
                                        Dim uiCantidad As UInt32
                                        Dim sUnidades As String
                                        Dim uiPrecio As UInt32
                                        Dim btImpuesto As Byte

                                        ' TIPO in ABRIR_CF reads a single character, but TIPO ITEM
                                        ' is read with CShort over the whole field up to the
                                        ' comma, so "12" gives 12 here.
                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            usTipoItem = CShort(Mid(sData, iNext + 1, iEnd - iNext))
                                            Console.WriteLine("1 TIPO ITEM: " & usTipoItem.ToString("D2"))
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 TIPO ITEM: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            sDescrItem = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("2 DESCRIPCION ITEM: " & sDescrItem)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("2 DESCRIPCION ITEM: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            sCodigoItem = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("3 CODIGO ITEM: " & sCodigoItem)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("3 CODIGO ITEM: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            ' CANTIDAD and PRECIO UNITARIO are read with CInt, so
                                            ' they must be whole-number text with no decimal
                                            ' separator. A value such as 2000 is passed to ItemCF
                                            ' as is, because the program applies no scaling of its
                                            ' own. Empty or non-numeric text throws and ends the
                                            ' run.
                                            uiCantidad = CInt(Mid(sData, iNext + 1, iEnd - iNext))
                                            Console.WriteLine("4 CANTIDAD ITEM: " & uiCantidad.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("4 CANTIDAD ITEM: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            ' UNIDADES is free text up to the next comma and may
                                            ' be empty.
                                            sUnidades = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("5 UNIDADES: " & sUnidades)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("5 UNIDADES: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            uiPrecio = CInt(Mid(sData, iNext + 1, iEnd - iNext))
                                            Console.WriteLine("6 PRECIO UNITARIO: " & uiPrecio.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("6 PRECIO UNITARIO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            ' TIPO IMPUESTO is the last field but, like TIPO, only
                                            ' the character at iNext counts, so "1>" gives 1 and
                                            ' "12>" also gives 1.
                                            btImpuesto = CByte(AscW(sData(iNext)) - 48)
                                            Console.WriteLine("7 TIPO IMPUESTO: " & btImpuesto.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("7 TIPO IMPUESTO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        ' On success the payload is usCantidadItems from
                                        ' RetornoItemCF, padded to five digits, so a count of 3
                                        ' answers "<ITEM_CF,OK,00003>".
                                        iReturn = Fenvalix.ItemCF(usTipoItem, sDescrItem, sCodigoItem, uiCantidad, sUnidades, uiPrecio, btImpuesto)
                                        If iReturn = 0 Then
                                            sData = Fenvalix.RetornoItemCF.usCantidadItems.ToString("D5")
                                        End If

                                    ' Takes one single-character MODO field, as in
                                    ' "<SUBTOTAL_CF,0>", and passes its digit value to SubtotalCF
                                    ' as a byte.
                                    Case "SUBTOTAL_CF"
                                        Dim btModo As Byte

                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            btModo = CByte(AscW(sData(iNext)) - 48)
                                            Console.WriteLine("1 MODO: " & btModo.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 MODO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iReturn = Fenvalix.SubtotalCF(btModo)
                                        If iReturn = 0 Then
                                            ' sResp(24) has 25 slots, with values at the even
                                            ' indexes and commas at the odd ones. The thirteen
                                            ' values are MontoExento, five Venta/Impuesto pairs,
                                            ' MontoTotal and CantidadItems. Amounts are padded to
                                            ' at least twelve digits and the count to at least
                                            ' eight. When no value is wider than that, the payload
                                            ' is 12 x 12 + 8 digits plus 12 commas, 164 characters
                                            ' in all.
                                            Dim sResp(24) As String
                                            sResp(0) = Fenvalix.RetornoSubtotalCF.uiMontoExento.ToString("D12")
                                            sResp(1) = ","
                                            sResp(2) = Fenvalix.RetornoSubtotalCF.uiMontoVenta1.ToString("D12")
                                            sResp(3) = ","
                                            sResp(4) = Fenvalix.RetornoSubtotalCF.uiMontoImpuesto1.ToString("D12")
                                            sResp(5) = ","
                                            sResp(6) = Fenvalix.RetornoSubtotalCF.uiMontoVenta2.ToString("D12")
                                            sResp(7) = ","
                                            sResp(8) = Fenvalix.RetornoSubtotalCF.uiMontoImpuesto2.ToString("D12")
                                            sResp(9) = ","
                                            sResp(10) = Fenvalix.RetornoSubtotalCF.uiMontoVenta3.ToString("D12")
                                            sResp(11) = ","
                                            sResp(12) = Fenvalix.RetornoSubtotalCF.uiMontoImpuesto3.ToString("D12")
                                            sResp(13) = ","
                                            sResp(14) = Fenvalix.RetornoSubtotalCF.uiMontoVenta4.ToString("D12")
                                            sResp(15) = ","
                                            sResp(16) = Fenvalix.RetornoSubtotalCF.uiMontoImpuesto4.ToString("D12")
                                            sResp(17) = ","
                                            sResp(18) = Fenvalix.RetornoSubtotalCF.uiMontoVenta5.ToString("D12")
                                            sResp(19) = ","
                                            sResp(20) = Fenvalix.RetornoSubtotalCF.uiMontoImpuesto5.ToString("D12")
                                            sResp(21) = ","
                                            sResp(22) = Fenvalix.RetornoSubtotalCF.uiMontoTotal.ToString("D12")
                                            sResp(23) = ","
                                            sResp(24) = Fenvalix.RetornoSubtotalCF.uiCantidadItems.ToString("D8")
                                            sData = String.Concat(sResp)
                                        End If

                                    ' Expects TIPO PAGO as one character, then FORMA PAGO,
                                    ' DESCRIPCION PAGO and MONTO PAGO, for example
                                    ' "<PAGO_CF,1,01,EFECTIVO,5000>". FORMA PAGO goes through
                                    ' CShort, so leading zeros are fine and "01" becomes 1.
                                    Case "PAGO_CF"
                                        Dim btTipoPago As Byte
                                        Dim usFormaPago As UInt16
                                        Dim sDescrPago As String
                                        Dim uiMontoPago As UInt32

                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            btTipoPago = CByte(AscW(sData(iNext)) - 48)
                                            Console.WriteLine("1 TIPO PAGO: " & btTipoPago.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 TIPO PAGO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            usFormaPago = CShort(Mid(sData, iNext + 1, iEnd - iNext))
                                            Console.WriteLine("2 FORMA PAGO: " & usFormaPago.ToString("D2"))
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("2 FORMA PAGO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            sDescrPago = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("3 DESCRIPCION PAGO: " & sDescrPago)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("3 DESCRIPCION PAGO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            ' MONTO PAGO ends at '>' and is read with CInt, so it
                                            ' must be whole-number text. The answer gives two
                                            ' twelve-digit amounts, MontoPorPagar and then
                                            ' MontoCambio, for example
                                            ' "<PAGO_CF,OK,000000000000,000000001500>".
                                            uiMontoPago = CInt(Mid(sData, iNext + 1, iEnd - iNext))
                                            Console.WriteLine("4 MONTO PAGO: " & uiMontoPago.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("4 MONTO PAGO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iReturn = Fenvalix.PagoCF(btTipoPago, usFormaPago, sDescrPago, uiMontoPago)
                                        If iReturn = 0 Then
                                            sData = Fenvalix.RetornoPagoCF.uiMontoPorPagar.ToString("D12") & "," & Fenvalix.RetornoPagoCF.uiMontoCambio.ToString("D12")
                                        End If

                                    ' Expects MODO, DESCRIPCION and PORCENTAJE, for example
                                    ' "<DESC_REC_CF,0,DESCUENTO,10>". PORCENTAJE is read with CInt
                                    ' and passed to DescuentoCF unchanged. The answer is
                                    ' uiSubtotalParcial from RetornoDescuentoCF, padded to twelve
                                    ' digits.
                                    Case "DESC_REC_CF"
                                        Dim btModo As Byte
                                        Dim sDescr As String
                                        Dim usPorcentaje As UInt16

                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            btModo = CByte(AscW(sData(iNext)) - 48)
                                            Console.WriteLine("1 MODO: " & btModo.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 MODO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            sDescr = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("3 DESCRIPCION: " & sDescr)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("3 DESCRIPCION: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            usPorcentaje = CInt(Mid(sData, iNext + 1, iEnd - iNext))
                                            Console.WriteLine("4 PORCENTAJE: " & usPorcentaje.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("4 PORCENTAJE: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iReturn = Fenvalix.DescuentoCF(btModo, sDescr, usPorcentaje)
                                        If iReturn = 0 Then
                                            sData = Fenvalix.RetornoDescuentoCF.uiSubtotalParcial.ToString("D12")
                                        End If

                                    ' Takes no parameters. The answer carries the total as twelve
                                    ' digits, then the document number as eight, so a total of
                                    ' 1500 on document 42 gives
                                    ' "<CERRAR_CF,OK,000000001500,00000042>".
                                    Case "CERRAR_CF"
                                        iReturn = Fenvalix.CerrarCF()
                                        If iReturn = 0 Then
                                            sData = Fenvalix.RetornoCerrarCF.uiMontoTotal.ToString("D12") & "," & Fenvalix.RetornoCerrarCF.uiNumeroDocumento.ToString("D8")
                                        End If

                                    ' On success the payload is empty, yet the answer line keeps
                                    ' the comma before the bracket: "<CANCELAR_CF,OK,>". Every
                                    ' later case that sets sData to "" answers in the same shape.
                                    Case "CANCELAR_CF"
                                        iReturn = Fenvalix.CancelarCF()
                                        If iReturn = 0 Then
                                            sData = ""
                                        End If

                                    ' The text runs from the first comma to the first '>' after
                                    ' it, so it may contain commas but not '>'.
                                    ' "<TEXTO_CF,GRACIAS, VUELVA>" sends "GRACIAS, VUELVA" with
                                    ' its inner space kept. ComentarioCF gets the constant
                                    ' vNinguno and three zeros for its other parameters.
                                    Case "TEXTO_CF"
                                        Dim sTexto As String

                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            sTexto = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("1 TEXTO: " & sTexto)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 TEXTO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iReturn = Fenvalix.ComentarioCF(sTexto, CyteDexClass.vNinguno, 0, 0, 0)
                                        If iReturn = 0 Then
                                            sData = ""
                                        End If

                                    Case "INFORMACION_CF"
                                        ' Takes no parameters and reads
                                        ' RetornoDatosMaestroTransacciones, the same record the
                                        ' BUSQUEDA_REIMPRESION case reads after its search. The
                                        ' record has four Venta/Impuesto pairs plus
                                        ' MontoDescuento, where the subtotal answer has five
                                        ' pairs.
                                        iReturn = Fenvalix.InformacionCF()
                                        If iReturn = 0 Then
                                            Dim sResp(40) As String
                                            ' Twenty-one values in the order below, with fixed
                                            ' widths: type 2 digits, document numbers 8, amounts 12,
                                            ' item count 4. Text fields are joined as returned, with
                                            ' no quoting.
                                            sResp(0) = Fenvalix.RetornoDatosMaestroTransacciones.usTipoDocumento.ToString("D2")
                                            sResp(1) = ","
                                            sResp(2) = Fenvalix.RetornoDatosMaestroTransacciones.uiNumeroDocumento.ToString("D8")
                                            sResp(3) = ","
                                            sResp(4) = Fenvalix.RetornoDatosMaestroTransacciones.sFechaDocumento
                                            sResp(5) = ","
                                            sResp(6) = Fenvalix.RetornoDatosMaestroTransacciones.sHoraDocumento
                                            sResp(7) = ","
                                            sResp(8) = Fenvalix.RetornoDatosMaestroTransacciones.sRucComprador
                                            sResp(9) = ","
                                            sResp(10) = Fenvalix.RetornoDatosMaestroTransacciones.usDvComprador.ToString("D2")
                                            sResp(11) = ","
                                            sResp(12) = Fenvalix.RetornoDatosMaestroTransacciones.sNombreComprador
                                            sResp(13) = ","
                                            sResp(14) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoExento.ToString("D12")
                                            sResp(15) = ","
                                            sResp(16) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoVenta1.ToString("D12")
                                            sResp(17) = ","
                                            sResp(18) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoImpuesto1.ToString("D12")
                                            sResp(19) = ","
                                            sResp(20) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoVenta2.ToString("D12")
                                            sResp(21) = ","
                                            sResp(22) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoImpuesto2.ToString("D12")
                                            sResp(23) = ","
                                            sResp(24) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoVenta3.ToString("D12")
                                            sResp(25) = ","
                                            sResp(26) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoImpuesto3.ToString("D12")
                                            sResp(27) = ","
                                            sResp(28) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoVenta4.ToString("D12")
                                            sResp(29) = ","
                                            sResp(30) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoImpuesto4.ToString("D12")
                                            sResp(31) = ","
                                            sResp(32) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoDescuento.ToString("D12")
                                            sResp(33) = ","
                                            sResp(34) = Fenvalix.RetornoDatosMaestroTransacciones.usCantidadItems.ToString("D4")
                                            sResp(35) = ","
                                            sResp(36) = Fenvalix.RetornoDatosMaestroTransacciones.bIndicadorAnulacion.ToString()
                                            sResp(37) = ","
                                            sResp(38) = Fenvalix.RetornoDatosMaestroTransacciones.uiNumeroDocumentoReferencia.ToString("D8")
                                            sResp(39) = ","
                                            sResp(40) = Fenvalix.RetornoDatosMaestroTransacciones.sSerialReferencia
                                            sData = String.Concat(sResp)
                                        End If

                                    ' ABRIR_DNF, TEXTO_DNF and CERRAR_DNF map to AbrirCNF,
                                    ' LineaCNF and CerrarCNF, and only the close returns data.
                                    ' They are sent in file order, and any objection to that order
                                    ' shows up only as a nonzero result and an ERROR line.
                                    Case "ABRIR_DNF"
                                        iReturn = Fenvalix.AbrirCNF()
                                        If iReturn = 0 Then
                                            sData = ""
                                        End If

                                    ' The text is read the same way as in TEXTO_CF, up to the
                                    ' first '>'. LineaCNF gets the same vNinguno and zero extra
                                    ' arguments.
                                    Case "TEXTO_DNF"
                                        Dim sTexto As String

                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            sTexto = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("1 TEXTO: " & sTexto)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 TEXTO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iReturn = Fenvalix.LineaCNF(sTexto, CyteDexClass.vNinguno, 0, 0, 0)
                                        If iReturn = 0 Then
                                            sData = ""
                                        End If

                                    Case "CERRAR_DNF"
                                        iReturn = Fenvalix.CerrarCNF()
                                        If iReturn = 0 Then
                                            ' The answer is the document number of the closed
                                            ' document, padded to eight digits, so 7 gives
                                            ' "<CERRAR_DNF,OK,00000007>".
                                            sData = Fenvalix.RetornoCerrarCNF.uiNumeroDocumento.ToString("D8")
                                        End If

                                    ' Answers the date and time as the two strings
                                    ' RetornoObtenerFechaHora holds, joined by a comma with no
                                    ' reformatting.
                                    Case "OBTENER_FECHA_HORA"
                                        iReturn = Fenvalix.ObtenerFechaHora()
                                        If iReturn = 0 Then
                                            sData = Fenvalix.RetornoObtenerFechaHora.sFecha & "," & Fenvalix.RetornoObtenerFechaHora.sHora
                                        End If

                                    ' Expects the date up to the first comma and the time up to
                                    ' '>'. Both strings are passed to ConfigurarFechaHora without
                                    ' any check here, so any format rule shows up only in its
                                    ' result code.
                                    Case "CONFIGURAR_FECHA_HORA"
                                        Dim sFecha As String
                                        Dim sHora As String

                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            sFecha = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("1 FECHA: " & sFecha)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 FECHA: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            sHora = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("2 HORA: " & sHora)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 FECHA: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iReturn = Fenvalix.ConfigurarFechaHora(sFecha, sHora)
                                        If iReturn = 0 Then
                                            sData = ""
                                        End If

                                    ' The line count ends at '>' and goes through CShort.
                                    ' "<AVANZA_PAPEL,3>" passes 3 to AvanzarPapel, and an empty
                                    ' count ends the run.
                                    Case "AVANZA_PAPEL"
                                        Dim usLineas As UInt16

                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            usLineas = CShort(Mid(sData, iNext + 1, iEnd - iNext))
                                            Console.WriteLine("1 LINEAS: " & usLineas.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 LINEAS: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iReturn = Fenvalix.AvanzarPapel(usLineas)
                                        If iReturn = 0 Then
                                            sData = ""
                                        End If

                                    ' GAVETA_A and GAVETA_B differ only in the drawer constant
                                    ' passed, vCajon_1 or vCajon_2. Neither takes parameters, and
                                    ' both answer with an empty payload.
                                    Case "GAVETA_A"
                                        iReturn = Fenvalix.AbrirCajonDinero(CyteDexClass.vCajon_1)
                                        If iReturn = 0 Then
                                            sData = ""
                                        End If

                                    Case "GAVETA_B"
                                        iReturn = Fenvalix.AbrirCajonDinero(CyteDexClass.vCajon_2)
                                        If iReturn = 0 Then
                                            sData = ""
                                        End If

                                    ' REPORTE_Z answers with the report number padded to eight
                                    ' digits, while REPORTE_X answers with an empty payload.
                                    Case "REPORTE_Z"
                                        iReturn = Fenvalix.ReporteZ()
                                        If iReturn = 0 Then
                                            sData = Fenvalix.RetornoReporteZ.uiNumeroReporte.ToString("D8")
                                        End If

                                    Case "REPORTE_X"
                                        iReturn = Fenvalix.ReporteX()
                                        If iReturn = 0 Then
                                            sData = ""
                                        End If

                                    ' FUENTE is a single character read like TIPO, so
                                    ' "<CONFIGURAR_FUENTE,2>" passes 2. The second argument to
                                    ' ConfigurarFuente is 0 on every call from here.
                                    Case "CONFIGURAR_FUENTE"
                                        Dim btFuente As Byte

                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            btFuente = CByte(AscW(sData(iNext)) - 48)
                                            Console.WriteLine("1 FUENTE: " & btFuente.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 FUENTE: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iReturn = Fenvalix.ConfigurarFuente(btFuente, 0)
                                        If iReturn = 0 Then
                                            sData = ""
                                        End If

                                    ' usCodigoRespuesta is written as four uppercase hexadecimal
                                    ' digits, so 255 becomes "00FF". usEstado is plain decimal,
                                    ' and sStatusFiscal is joined as returned.
                                    Case "OBTENER_ESTADO"
                                        iReturn = Fenvalix.ObtenerEstado()
                                        If iReturn = 0 Then
                                            Dim sResp(4) As String
                                            sResp(0) = Fenvalix.RetornoObtenerEstado.usCodigoRespuesta.ToString("X4")
                                            sResp(1) = ","
                                            sResp(2) = Fenvalix.RetornoObtenerEstado.usEstado.ToString()
                                            sResp(3) = ","
                                            sResp(4) = Fenvalix.RetornoObtenerEstado.sStatusFiscal
                                            sData = String.Concat(sResp)
                                        End If

                                    ' Ten values in order: IdPais, the firmware high and low parts
                                    ' as two digits each, Marca, Modelo, IdMecanismo, the two
                                    ' capacities and the two remaining capacities. Only the
                                    ' firmware parts are padded, and the others are plain decimal
                                    ' or text as returned, so field widths vary.
                                    Case "OBTENER_PC"
                                        iReturn = Fenvalix.ObtenerCaracteristicasPc()
                                        If iReturn = 0 Then
                                            Dim sResp(18) As String
                                            sResp(0) = Fenvalix.RetornoObtenerCaracteristicasPC.sIdPais
                                            sResp(1) = ","
                                            sResp(2) = Fenvalix.RetornoObtenerCaracteristicasPC.usVersionFwH.ToString("D2")
                                            sResp(3) = ","
                                            sResp(4) = Fenvalix.RetornoObtenerCaracteristicasPC.usVersionFwL.ToString("D2")
                                            sResp(5) = ","
                                            sResp(6) = Fenvalix.RetornoObtenerCaracteristicasPC.sMarca
                                            sResp(7) = ","
                                            sResp(8) = Fenvalix.RetornoObtenerCaracteristicasPC.sModelo
                                            sResp(9) = ","
                                            sResp(10) = Fenvalix.RetornoObtenerCaracteristicasPC.usIdMecanismo.ToString()
                                            sResp(11) = ","
                                            sResp(12) = Fenvalix.RetornoObtenerCaracteristicasPC.uiCapacidadMf.ToString()
                                            sResp(13) = ","
                                            sResp(14) = Fenvalix.RetornoObtenerCaracteristicasPC.uiCapacidadMa.ToString()
                                            sResp(15) = ","
                                            sResp(16) = Fenvalix.RetornoObtenerCaracteristicasPC.usCapacidadRestanteMf.ToString()
                                            sResp(17) = ","
                                            sResp(18) = Fenvalix.RetornoObtenerCaracteristicasPC.sCapacidadRestanteMa
                                            sData = String.Concat(sResp)
                                        End If

                                    ' Five serial strings joined with commas in the order Fiscal,
                                    ' Printer, Kit, Mf and Ma, with no padding or quoting.
                                    Case "OBTENER_SERIAL"
                                        iReturn = Fenvalix.ObtenerDatosSerializacion()
                                        If iReturn = 0 Then
                                            Dim sResp(8) As String
                                            sResp(0) = Fenvalix.RetornoObtenerDatosSerializacion.sSerialFiscal
                                            sResp(1) = ","
                                            sResp(2) = Fenvalix.RetornoObtenerDatosSerializacion.sSerialPrinter
                                            sResp(3) = ","
                                            sResp(4) = Fenvalix.RetornoObtenerDatosSerializacion.sSerialKit
                                            sResp(5) = ","
                                            sResp(6) = Fenvalix.RetornoObtenerDatosSerializacion.sSerialMf
                                            sResp(7) = ","
                                            sResp(8) = Fenvalix.RetornoObtenerDatosSerializacion.sSerialMa
                                            sData = String.Concat(sResp)
                                        End If

                                    ' Twelve values: RazonSocialContribuyente,
                                    ' DireccionFiscalContribuyente, RucContribuyente,
                                    ' DvContribuyente, NombreComercial, RazonSocialDistribuidor,
                                    ' RucDistribuidor, DvDistribuidor and then Tasa1 to Tasa4. The
                                    ' DVs are padded to two digits and each tasa to four, so 500
                                    ' becomes "0500".
                                    Case "OBTENER_FISCAL"
                                        iReturn = Fenvalix.ObtenerDatosFiscalizacion()
                                        If iReturn = 0 Then
                                            Dim sResp(22) As String
                                            sResp(0) = Fenvalix.RetornoObtenerDatosFiscalizacion.sRazonSocialContribuyente
                                            sResp(1) = ","
                                            sResp(2) = Fenvalix.RetornoObtenerDatosFiscalizacion.sDireccionFiscalContribuyente
                                            sResp(3) = ","
                                            sResp(4) = Fenvalix.RetornoObtenerDatosFiscalizacion.sRucContribuyente
                                            sResp(5) = ","
                                            sResp(6) = Fenvalix.RetornoObtenerDatosFiscalizacion.usDvContribuyente.ToString("D2")
                                            sResp(7) = ","
                                            sResp(8) = Fenvalix.RetornoObtenerDatosFiscalizacion.sNombreComercial
                                            sResp(9) = ","
                                            sResp(10) = Fenvalix.RetornoObtenerDatosFiscalizacion.sRazonSocialDistribuidor
                                            sResp(11) = ","
                                            sResp(12) = Fenvalix.RetornoObtenerDatosFiscalizacion.sRucDistribuidor
                                            sResp(13) = ","
                                            sResp(14) = Fenvalix.RetornoObtenerDatosFiscalizacion.usDvDistribuidor.ToString("D2")
                                            sResp(15) = ","
                                            sResp(16) = Fenvalix.RetornoObtenerDatosFiscalizacion.usTasa1.ToString("D4")
                                            sResp(17) = ","
                                            sResp(18) = Fenvalix.RetornoObtenerDatosFiscalizacion.usTasa2.ToString("D4")
                                            sResp(19) = ","
                                            sResp(20) = Fenvalix.RetornoObtenerDatosFiscalizacion.usTasa3.ToString("D4")
                                            sResp(21) = ","
                                            sResp(22) = Fenvalix.RetornoObtenerDatosFiscalizacion.usTasa4.ToString("D4")
                                            sData = String.Concat(sResp)
                                        End If

                                    ' Expects a line number ending at the comma and text ending at
                                    ' '>', such as "<CONFIGURAR_HEADER,1,MI TIENDA>", and the text
                                    ' may contain commas. CONFIGURAR_TRAILER is parsed the same
                                    ' way but calls ConfigurarLineasCola.
                                    Case "CONFIGURAR_HEADER"
                                        Dim usNumeroLinea As UInt16
                                        Dim sTexto As String

                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            usNumeroLinea = CShort(Mid(sData, iNext + 1, iEnd - iNext))
                                            Console.WriteLine("1 NUMERO DE LINEA: " & usNumeroLinea.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 NUMERO DE LINEA: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            sTexto = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("2 TEXTO: " & sTexto)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("2 TEXTO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iReturn = Fenvalix.ConfigurarLineasEncabezado(usNumeroLinea, sTexto)
                                        If iReturn = 0 Then
                                            sData = ""
                                        End If

                                    ' Takes only a line number and answers with that line's text,
                                    ' sLinea, unpadded. OBTENER_TRAILER does the same through
                                    ' ObtenerLineasCola.
                                    Case "OBTENER_HEADER"
                                        Dim usNumeroLinea As UInt16
                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            usNumeroLinea = CShort(Mid(sData, iNext + 1, iEnd - iNext))
                                            Console.WriteLine("1 NUMERO DE LINEA: " & usNumeroLinea.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 NUMERO DE LINEA: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iReturn = Fenvalix.ObtenerLineasEncabezado(usNumeroLinea)
                                        If iReturn = 0 Then
                                            sData = Fenvalix.RetornoObtenerLineasEncabezado.sLinea
                                        End If

                                    Case "CONFIGURAR_TRAILER"
                                        Dim usNumeroLinea As UInt16
                                        Dim sTexto As String

                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            usNumeroLinea = CShort(Mid(sData, iNext + 1, iEnd - iNext))
                                            Console.WriteLine("1 NUMERO DE LINEA: " & usNumeroLinea.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 NUMERO DE LINEA: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            sTexto = Mid(sData, iNext + 1, iEnd - iNext)
                                            Console.WriteLine("2 TEXTO: " & sTexto)
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("2 TEXTO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iReturn = Fenvalix.ConfigurarLineasCola(usNumeroLinea, sTexto)
                                        If iReturn = 0 Then
                                            sData = ""
                                        End If

                                    Case "OBTENER_TRAILER"
                                        Dim usNumeroLinea As UInt16

                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            usNumeroLinea = CShort(Mid(sData, iNext + 1, iEnd - iNext))
                                            Console.WriteLine("1 NUMERO DE LINEA: " & usNumeroLinea.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 NUMERO DE LINEA: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iReturn = Fenvalix.ObtenerLineasCola(usNumeroLinea)
                                        If iReturn = 0 Then
                                            sData = Fenvalix.RetornoObtenerLineasCola.sLinea
                                        End If

                                    ' Answers the mechanism state as four uppercase hexadecimal
                                    ' digits, the same format OBTENER_ESTADO uses for its response
                                    ' code.
                                    Case "OBTENER_ESTADO_IMP"
                                        iReturn = Fenvalix.ObtenerEstadoMecanismo()
                                        If iReturn = 0 Then
                                            sData = Fenvalix.RetornoObtenerEstadoMecanismo.usEstadoMecanismo.ToString("X4")
                                        End If

                                    ' Expects MODO and TIPO as single characters and a document
                                    ' number ending at '>', for example
                                    ' "<BUSQUEDA_REIMPRESION,0,1,42>". The number is read with
                                    ' CInt and passed with the two digits to
                                    ' BusquedaReimpresionMa. Non-numeric or empty text ends the
                                    ' run.
                                    Case "BUSQUEDA_REIMPRESION"
                                        Dim btModo As Byte
                                        Dim btTipo As Byte
                                        Dim uiNumeroDocumento As UInt16

                                        iNext = iNext + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            btModo = CByte(AscW(sData(iNext)) - 48)
                                            Console.WriteLine("1 MODO: " & btModo.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("1 MODO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(",", iNext)
                                        Try
                                            btTipo = CByte(AscW(sData(iNext)) - 48)
                                            Console.WriteLine("2 TIPO: " & btTipo.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("2 TIPO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iNext = iEnd + 1
                                        iEnd = sData.IndexOf(">", iNext)
                                        Try
                                            uiNumeroDocumento = CInt(Mid(sData, iNext + 1, iEnd - iNext))
                                            Console.WriteLine("3 NUMERO DOCUMENTO: " & uiNumeroDocumento.ToString())
                                        Catch e As Exception
                                            Console.WriteLine(e.Message)
                                            Console.WriteLine("3 NUMERO DOCUMENTO: ERROR EN PARAMETRO")
                                            Exit Do
                                        End Try
                                        iReturn = Fenvalix.BusquedaReimpresionMa(btModo, btTipo, uiNumeroDocumento)
                                        If iReturn = 0 Then
                                            Dim sResp(40) As String
                                            ' This is the same record as INFORMACION_CF but with
                                            ' no zero padding on the numbers.
                                            ' Readers of this answer cannot rely on fixed field
                                            ' widths.
                                            sResp(0) = Fenvalix.RetornoDatosMaestroTransacciones.usTipoDocumento.ToString()
                                            sResp(1) = ","
                                            sResp(2) = Fenvalix.RetornoDatosMaestroTransacciones.uiNumeroDocumento.ToString()
                                            sResp(3) = ","
                                            sResp(4) = Fenvalix.RetornoDatosMaestroTransacciones.sFechaDocumento
                                            sResp(5) = ","
                                            sResp(6) = Fenvalix.RetornoDatosMaestroTransacciones.sHoraDocumento
                                            sResp(7) = ","
                                            sResp(8) = Fenvalix.RetornoDatosMaestroTransacciones.sRucComprador
                                            sResp(9) = ","
                                            sResp(10) = Fenvalix.RetornoDatosMaestroTransacciones.usDvComprador.ToString()
                                            sResp(11) = ","
                                            sResp(12) = Fenvalix.RetornoDatosMaestroTransacciones.sNombreComprador
                                            sResp(13) = ","
                                            sResp(14) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoExento.ToString()
                                            sResp(15) = ","
                                            sResp(16) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoVenta1.ToString()
                                            sResp(17) = ","
                                            sResp(18) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoImpuesto1.ToString()
                                            sResp(19) = ","
                                            sResp(20) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoVenta2.ToString()
                                            sResp(21) = ","
                                            sResp(22) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoImpuesto2.ToString()
                                            sResp(23) = ","
                                            sResp(24) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoVenta3.ToString()
                                            sResp(25) = ","
                                            sResp(26) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoImpuesto3.ToString()
                                            sResp(27) = ","
                                            sResp(28) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoVenta4.ToString()
                                            sResp(29) = ","
                                            sResp(30) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoImpuesto4.ToString()
                                            sResp(31) = ","
                                            sResp(32) = Fenvalix.RetornoDatosMaestroTransacciones.uiMontoDescuento.ToString()
                                            sResp(33) = ","
                                            sResp(34) = Fenvalix.RetornoDatosMaestroTransacciones.usCantidadItems.ToString()
                                            sResp(35) = ","
                                            sResp(36) = Fenvalix.RetornoDatosMaestroTransacciones.bIndicadorAnulacion.ToString()
                                            sResp(37) = ","
                                            sResp(38) = Fenvalix.RetornoDatosMaestroTransacciones.uiNumeroDocumentoReferencia.ToString()
                                            sResp(39) = ","
                                            sResp(40) = Fenvalix.RetornoDatosMaestroTransacciones.sSerialReferencia
                                            sData = String.Concat(sResp)
                                        End If

                                    Case Else
                                        ' A name no case knows is not sent to the printer and
                                        ' answers ERROR.
                                        iReturn = 1
                                End Select

                                ' iReturn holds the result of the printer call made by this
                                ' command, and 0 means success for every Fenvalix call here. A failed
                                ' call writes only "<NAME,ERROR>" with no code. The loop then goes
                                ' on, so later commands in the file are still sent to the printer.
                                If iReturn = 0 Then
                                    ' With the payload built by the case above, a success writes
                                    ' for example "<REPORTE_Z,OK,00000012>". The console gets the
                                    ' same name and payload separated by spaces.
                                    swOutFile.WriteLine("<" & sCommand & ",OK," & sData & ">")
                                    Console.WriteLine(sCommand & " OK " & sData)
                                Else
                                    swOutFile.WriteLine("<" & sCommand & ",ERROR>")
                                    Console.WriteLine(sCommand & " ERROR")
                                End If
                            End If
                        Loop

                        ' Reached when the file ends or when a parameter error leaves the loop
                        ' through Exit Do. The answer file then holds one line for each command
                        ' finished before that point, and the port is closed only after both
                        ' files.
                        srFile.Close()
                        swOutFile.Close()

                        iReturn = Fenvalix.CerrarPuerto()
                    Else
                        Console.WriteLine("No se puede abrir el puerto " & sPort)
                    End If
                Else
                    Console.WriteLine("Argumentos inválidos")
                End If
            Catch e As Exception
                Console.WriteLine(e.Message)
                If srFile IsNot Nothing Then srFile.Close()
                If swOutFile IsNot Nothing Then swOutFile.Close()
                Fenvalix.CerrarPuerto()
            End Try

            ' The pause only happens after a config.dat run with "<DEBUG,Y>" on its third line, so
            ' the console output can be read before the program ends.
            If bDebug = 1 Then
                Console.WriteLine("Presione cualquier tecla para continuar...")
                Console.Read()
            End If
        Else
            ' Shown only when VersionNetFrameWork rejects the version string. In that case no
            ' setting is read and no port is touched.
            Console.WriteLine("No se encontro Microsoft .NET Framework. Por favor instale la version mas reciente de http://www.microsoft.com/downloads/es-es/details.aspx?FamilyID=9cfb2d51-5ff4-4491-b0e5-b386f32c0992")
        End If

    End Sub

End Module
