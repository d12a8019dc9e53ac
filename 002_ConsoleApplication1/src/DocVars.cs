/*
 * Decodes one document record that starts at a caller-given offset inside a larger byte buffer,
 * and formats it as a tab-aligned text report. LoadArray reads single bytes, fixed-length byte
 * arrays, uints and doubles at offsets relative to that start. It uses BitConverter in the
 * machine's byte order and AndesUtiles.TacoFechaConvert for date values. The class is marked
 * Serializable, so all its fields, including the preallocated text arrays, belong to its
 * serialized state. ToString reflects only what the last LoadArray stored.
 */
using System;
using System.Text;
using AndesElectronica;

namespace ConsoleApplication1
{
    /// <summary>
    /// The record is 424 bytes long, measured from offset, so the buffer must satisfy buf.Length
    /// &gt;= offset + 424.
    /// </summary>
    [Serializable()]
    class DocVars
    {

        /// <summary>
        /// A null buffer, or an offset that leaves fewer than 424 bytes, makes Array.Copy or
        /// BitConverter throw. Fields written before that point keep their new values.
        /// </summary>
        public void LoadArray(byte [] buf, int offset)
	    {
	        uint   valor32;
	        double valordouble;



            // The first byte of the record is the document type, stored as a raw byte.
            OpenDocTipoDocumento = buf[offset];

            // Text fields are copied into the fixed arrays allocated at declaration, so these
            // lengths (101 and 21) must not exceed the array sizes. Relative byte 123 falls
            // between the two copies and is not read.
            Array.Copy(buf, 1+offset,   OpenDocRazonSocialComprador, 0, 101);
            Array.Copy(buf, 102+offset, OpenDocRucComprador, 0, 21);


            // The reference invoice number is at relative offset 124 and its date is at 128.
            valor32 = BitConverter.ToUInt32(buf, 124+offset);
            OpenDocNumeroFacturaReferencia =  valor32;

            valor32 = BitConverter.ToUInt32(buf, 128+offset);
            OpenDocFechaFacturaReferencia = AndesUtiles.TacoFechaConvert(valor32);

            // The reference fiscal serial occupies relative bytes 132 to 145, exactly filling the
            // 14-byte array.
            Array.Copy(buf, 132 + offset, OpenDocSerialFiscalReferencia, 0, 14);

            // hora
            valor32 = BitConverter.ToUInt16(buf, 146 + offset);

            // The document date is read from relative offset 148.
            valor32 = BitConverter.ToUInt32(buf, 148 + offset);
            OpenDocFechaDocumento = AndesUtiles.TacoFechaConvert(valor32);


            // Relative offsets 152, 156, 160 and 164 hold, in order, the open-document number, the
            // document number, its date and its item count, each 4 bytes wide.
            valor32 = BitConverter.ToUInt32(buf, 152 + offset);
            OpenDocNumeroDocumento = valor32;

            valor32 = BitConverter.ToUInt32(buf, 156+offset);
            DocVarsNumeroDocumento = valor32;

            valor32 = BitConverter.ToUInt32(buf, 160 + offset);
            DocVarsFechaDocumento = AndesUtiles.TacoFechaConvert(valor32);

            valor32 = BitConverter.ToUInt32(buf, 164 + offset);
            DocVarsNumeroItemsDocumento = valor32;

            // The payment form is a single byte at relative offset 168. No field is read from 169
            // to 175, and the doubles resume at 176.
            FormaPago = buf[168 + offset];
           
           
                        
            // Doubles from 176 to 264 are 8 bytes apart: payment value, balance, discount percent
            // and value, subtotal, grand total, document discount, exempt amount and the four rate
            // buckets.
            valordouble = BitConverter.ToDouble(buf, 176 + offset);
            ValorPago = valordouble;

            valordouble = BitConverter.ToDouble(buf, 184 + offset);
            SaldoPago = valordouble;

            valordouble = BitConverter.ToDouble(buf, 192 + offset);
            DiscPorc = valordouble;

            valordouble = BitConverter.ToDouble(buf, 200 + offset);
            DiscValue = valordouble;

            valordouble = BitConverter.ToDouble(buf, 208 + offset);
            ResDocSubtotalDocumento = valordouble;

            valordouble = BitConverter.ToDouble(buf, 216 + offset);
            ResDocTotalGeneralDocumento = valordouble;
            
            valordouble = BitConverter.ToDouble(buf, 224 + offset);
            TotalDescuentoDocumento = valordouble;

            valordouble = BitConverter.ToDouble(buf, 232 + offset);
            TaxStructTotalExcento = valordouble;

            valordouble = BitConverter.ToDouble(buf, 240 + offset);
            TaxStruct_7 = valordouble;
            valordouble = BitConverter.ToDouble(buf, 248 + offset);
            TaxStruct_10 = valordouble;
            valordouble = BitConverter.ToDouble(buf, 256 + offset);
            TaxStruct_15 = valordouble;
            valordouble = BitConverter.ToDouble(buf, 264 + offset);
            TaxStruct_x = valordouble;

            // Ten payment totals run from 272 to 344, and ten counts follow from 352 to 388 in the
            // same order. The total at 272 + 8k pairs with the count at 352 + 4k; for cheque, k =
            // 3 gives 296 and 364.
            valordouble = BitConverter.ToDouble(buf, 272 + offset);
            TotalPagosEfectivo = valordouble;
            valordouble = BitConverter.ToDouble(buf, 280 + offset);
            TotalPagosTDebito = valordouble;
            valordouble = BitConverter.ToDouble(buf, 288 + offset);
            TotalPagosTCredito = valordouble; 
            valordouble = BitConverter.ToDouble(buf, 296 + offset);
            TotalPagosCheque = valordouble; 
            valordouble = BitConverter.ToDouble(buf, 304 + offset);
            TotalPagosClubes = valordouble; 
            valordouble = BitConverter.ToDouble(buf, 312 + offset);
            TotalPagoBonos = valordouble; 
            valordouble = BitConverter.ToDouble(buf, 320 + offset);
            TotalPagoCertificados = valordouble; 
            valordouble = BitConverter.ToDouble(buf, 328 + offset);
            TotalPagosNCredito = valordouble; 
            valordouble = BitConverter.ToDouble(buf, 336 + offset);
            TotalPagosOtros2 = valordouble; 
            valordouble = BitConverter.ToDouble(buf, 344 + offset);
            TotalPagosOtros3 = valordouble;
            
            
            valor32 = BitConverter.ToUInt32(buf, 352 + offset);
            NumPagosEfectivo = valor32;
            
            valor32 = BitConverter.ToUInt32(buf, 356 + offset);
            NumPagosTDebito = valor32;
            
            valor32 = BitConverter.ToUInt32(buf, 360 + offset);
            NumPagosTCredito = valor32;
            
            valor32 = BitConverter.ToUInt32(buf, 364 + offset);
            NumPagosCheque = valor32;
            
            valor32 = BitConverter.ToUInt32(buf, 368 + offset);
            NumPagosClubes = valor32;
            
            valor32 = BitConverter.ToUInt32(buf, 372 + offset);
            NumPagosBonos = valor32;
            
            valor32 = BitConverter.ToUInt32(buf, 376 + offset);
            NumPagosCertificados = valor32;
            
            valor32 = BitConverter.ToUInt32(buf, 380 + offset);
            NumPagosNCredito = valor32;
            
            valor32 = BitConverter.ToUInt32(buf, 384 + offset);
            NumPagosOtros2 = valor32;
            
            valor32 = BitConverter.ToUInt32(buf, 388 + offset);
            NumPagosOtros3 = valor32;
            
            // The four calculated rate totals occupy 392 to 416. The last one ends at relative
            // byte 423.
            valordouble = BitConverter.ToDouble(buf, 392 + offset);
            Total7PorCiento = valordouble;

            valordouble = BitConverter.ToDouble(buf, 400 + offset);
            Total10PorCiento = valordouble;

            valordouble = BitConverter.ToDouble(buf, 408 + offset);
            Total15PorCiento = valordouble;

            valordouble = BitConverter.ToDouble(buf, 416 + offset);
            TotalXPorCiento = valordouble;


        }


        /// <summary>
        /// Fields are printed in a fixed order with tab padding so the '=' signs align. Numbers and
        /// dates use the current culture's formatting.
        /// </summary>
        public override string ToString()
	    {
            StringBuilder temp = new StringBuilder();

            temp.AppendLine("Tipo Documento\t\t\t=" + OpenDocTipoDocumento.ToString());
            // Text bytes are decoded as ASCII, so any byte above 127 shows as '?'. Every NUL is
            // removed, wherever it appears, so the zero padding after a short name vanishes.
            temp.AppendLine("Razon Social Comprador\t\t=" + Encoding.ASCII.GetString(OpenDocRazonSocialComprador).Replace("\0", ""));
            temp.AppendLine("Numero Factura Referencia\t=" + OpenDocNumeroFacturaReferencia.ToString());
            temp.AppendLine("Fecha Factura Referencia\t=" + OpenDocFechaFacturaReferencia.ToString());
            temp.AppendLine("Serial Fiscal\t\t\t=" + Encoding.ASCII.GetString(OpenDocSerialFiscalReferencia).Replace("\0", ""));
            temp.AppendLine("OpenDoc Fecha Documento\t\t=" + OpenDocFechaDocumento.ToString());
            temp.AppendLine("OpenDoc Numero Documento\t=" + OpenDocNumeroDocumento.ToString());
            temp.AppendLine("DocVars Numero Documento\t=" + DocVarsNumeroDocumento.ToString());
            temp.AppendLine("DocVars Fecha Documento\t\t=" + DocVarsFechaDocumento.ToString());
            temp.AppendLine("DocVars Numero Items Documento\t=" + DocVarsNumeroItemsDocumento.ToString());
            temp.AppendLine("Resumen Subtotal Documento\t=" + ResDocSubtotalDocumento.ToString());
            temp.AppendLine("Resumen Total General Documento\t=" + ResDocTotalGeneralDocumento.ToString());
            temp.AppendLine("Resumen Total Desc. Documento\t=" + TotalDescuentoDocumento.ToString());
            temp.AppendLine("Total Exento Documento\t\t=" + TaxStructTotalExcento.ToString());
            temp.AppendLine("Total 7 % Documento\t\t=" + TaxStruct_7.ToString());
            temp.AppendLine("Total 10 % Documento\t\t=" + TaxStruct_10.ToString());
            temp.AppendLine("Total 15 % Documento\t\t=" + TaxStruct_15.ToString());
            temp.AppendLine("Total X% Documento\t\t=" + TaxStruct_x.ToString());
            temp.AppendLine("Total Pagos Efectivo\t\t=" + TotalPagosEfectivo.ToString());
            temp.AppendLine("Total Pagos T. Debito\t\t=" + TotalPagosTDebito.ToString());
            temp.AppendLine("Total Pagos T. Credito\t\t=" + TotalPagosTCredito.ToString());
            temp.AppendLine("Total Pagos Cheque\t\t=" + TotalPagosCheque.ToString());
            temp.AppendLine("Total Pagos Clubes\t\t=" + TotalPagosClubes.ToString());
            temp.AppendLine("Total Pagos Bonos\t\t=" + TotalPagoBonos.ToString());
            temp.AppendLine("Total Pagos Certificados\t=" + TotalPagoCertificados.ToString());
            temp.AppendLine("Total Pagos Notas CR\t\t=" + TotalPagosNCredito.ToString());
            temp.AppendLine("Total Pagos Otros 2\t\t=" + TotalPagosOtros2.ToString());
            temp.AppendLine("Total Pagos Otros 3\t\t=" + TotalPagosOtros3.ToString());
            temp.AppendLine("Numero de pagos Efectivo\t=" + NumPagosEfectivo.ToString());
            temp.AppendLine("Numero de pagos T. Debito\t=" + NumPagosTDebito.ToString());
            temp.AppendLine("Numero de pagos T. Credito\t=" + NumPagosTCredito.ToString());
            temp.AppendLine("Numero de Pagos Cheque\t\t=" + NumPagosCheque.ToString());
            temp.AppendLine("Numero de Pagos Clubes\t\t=" + NumPagosClubes.ToString());
            temp.AppendLine("Numero de Pagos Bonos\t\t=" + NumPagosBonos.ToString());
            temp.AppendLine("Numero de Pagos Certificados\t=" + NumPagosCertificados.ToString());
            temp.AppendLine("Numero de Pagos Notas CR\t=" + NumPagosNCredito.ToString());
            temp.AppendLine("Numero de Pagos Otros2\t\t=" + NumPagosOtros2.ToString());
            temp.AppendLine("Numero de Pagos Otros3\t\t=" + NumPagosOtros3.ToString());
            temp.AppendLine("Total 7 % Calculado\t\t=" + Total7PorCiento.ToString());
            temp.AppendLine("Total 10 % Calculado\t\t=" + Total10PorCiento.ToString());
            temp.AppendLine("Total 15 % Calculado\t\t=" + Total15PorCiento.ToString());
            temp.AppendLine("Total X % Calculado\t\t=" + TotalXPorCiento.ToString());
           
            
            
            

            return temp.ToString();
        }

        /// <summary>
        /// Does nothing itself; the field initializers allocate the byte arrays that LoadArray
        /// copies into.
        /// </summary>
        public DocVars()
        {
        }

        private Byte DocVarsRegCode;
        private Byte OpenDocRegCode;
        private Byte OpenDocTipoDocumento;
        /// <summary>
        /// These sizes match the copy lengths in LoadArray (101, 21 and 14). Shrinking any of them
        /// would make Array.Copy throw.
        /// </summary>
        private byte[] OpenDocRazonSocialComprador = new Byte[101];
        private byte[] OpenDocRucComprador = new Byte[21];
        private UInt32 OpenDocNumeroFacturaReferencia;
        /// <summary>
        /// Public, so the reference invoice date can be read without going through ToString.
        /// </summary>
        public DateTime OpenDocFechaFacturaReferencia;
        private byte[] OpenDocSerialFiscalReferencia = new byte[14];
        private DateTime OpenDocFechaDocumento;
        private UInt32 OpenDocNumeroDocumento;
        private UInt32 DocVarsNumeroDocumento;
        private DateTime DocVarsFechaDocumento;
        private UInt32 DocVarsNumeroItemsDocumento;
        private byte FormaPago;
        private double ValorPago;
        private double SaldoPago;
        private double DiscPorc;
        private double DiscValue;
        private Byte ResDocRegcode;
        private double ResDocSubtotalDocumento;
        private double ResDocTotalGeneralDocumento;
        private double TotalDescuentoDocumento;
        private double TaxStructTotalExcento;
        private double TaxStruct_7;
        private double TaxStruct_10;
        private double TaxStruct_15;
        private double TaxStruct_x;
        /// <summary>
        /// Declared as total/count pairs, while in the buffer all totals precede all counts.
        /// </summary>
        private double TotalPagosEfectivo;
        private UInt32 NumPagosEfectivo;
        private double TotalPagosTDebito;
        private UInt32 NumPagosTDebito;
        private double TotalPagosTCredito;
        private UInt32 NumPagosTCredito;
        private double TotalPagosCheque;
        private UInt32 NumPagosCheque;
        private double TotalPagosClubes;
        private UInt32 NumPagosClubes;
        private double TotalPagoBonos;
        private UInt32 NumPagosBonos;
        private double TotalPagoCertificados;
        private UInt32 NumPagosCertificados;
        private double TotalPagosNCredito;
        private UInt32 NumPagosNCredito;
        private double TotalPagosOtros2;
        private UInt32 NumPagosOtros2;
        private double TotalPagosOtros3;
        private UInt32 NumPagosOtros3;
        /// <summary>
        /// These hold the calculated rate totals, read from relative offsets 392, 400, 408 and 416.
        /// </summary>
        private double Total7PorCiento;
        private double Total10PorCiento;
        private double Total15PorCiento;
        private double TotalXPorCiento;
    }
}
