/*
 * Decodes a fixed binary layout of fiscal counters from a byte buffer into fields, then renders
 * those fields as a tab-aligned text report. LoadArray reads each value at a hard-coded offset
 * from the start of the buffer with BitConverter, which uses the machine's byte order, so the
 * buffer must already be in that order. Each call overwrites every field it reads, and ToString
 * only formats whatever the last LoadArray left, so LoadArray must run first for the report to
 * show anything but default values. The date at the start of the buffer is turned into a DateTime
 * by AndesUtiles.TacoFechaConvert.
 */
using System;
using System.Text;
using AndesElectronica;

namespace ConsoleApplication1
{
    /// <summary>
    /// The counters are set only by LoadArray. Only NumeroFacturaFinal, NumeroNotasDB and
    /// NumeroNotasCR can be read from outside; every other value is exposed only through the
    /// ToString text.
    /// </summary>
    class ContadoresFiscales
    {

        /// <summary>
        /// The buffer must hold at least 468 bytes, because the last read is a uint at offset 464.
        /// A null buffer or a shorter one makes BitConverter throw part way through, and fields
        /// assigned before the failing read keep their new values while later ones keep their old
        /// values.
        /// </summary>
        public void LoadArray(byte[] buf)
        {
            // These two locals are scratch holders reused for every read. Each value goes through
            // one of them before it is stored in its field.
            uint numero32;
            double valordouble;



            // The first four bytes are a uint date value. Its conversion to DateTime is left
            // entirely to AndesUtiles.TacoFechaConvert.
            numero32 = BitConverter.ToUInt32(buf, 0);
            FechaHoraUltimoZ = AndesUtiles.TacoFechaConvert(numero32);

            // Offsets 4 to 20 hold five consecutive uints, each 4 bytes wide, so the integer block
            // ends at byte 23 and the doubles begin at 24.
            numero32 = BitConverter.ToUInt32(buf, 4);
            NumeroUltimoZ = numero32;

            numero32 = BitConverter.ToUInt32(buf, 8);
            NumeroFacturaInicial = numero32;


            numero32 = BitConverter.ToUInt32(buf, 12);
            NumeroFacturaFinal = numero32;


            numero32 = BitConverter.ToUInt32(buf, 16);
            NumeroFacturasAnuladas = numero32;

            numero32 = BitConverter.ToUInt32(buf, 20);
            numDctosNoFiscales = numero32;


            // From here the doubles sit 8 bytes apart, so field k of this run is at 24 + 8k. For
            // example, TotalXPorCientoFactura is k = 6, giving offset 72.
            valordouble = BitConverter.ToDouble(buf, 24);
            TotalDescuentoFacturas = valordouble;

            valordouble = BitConverter.ToDouble(buf, 32);
            TotalVentasFacturas = valordouble;
            valordouble = BitConverter.ToDouble(buf, 40);
            TotalExcentoFactura = valordouble;
            valordouble = BitConverter.ToDouble(buf, 48);
            Total7PorCientoFactura = valordouble;
            valordouble = BitConverter.ToDouble(buf, 56);
            Total10PorCientoFactura = valordouble;
            valordouble = BitConverter.ToDouble(buf, 64);
            Total15PorCientoFactura = valordouble;
            valordouble = BitConverter.ToDouble(buf, 72);
            TotalXPorCientoFactura = valordouble;


            // The debit-note block spans offsets 80 to 128: the total, the exempt amount, the four
            // rate buckets and ISC.
            valordouble = BitConverter.ToDouble(buf, 80);
            TotalNotasDB = valordouble;

            valordouble = BitConverter.ToDouble(buf, 88);
            TotalExcentoNotasDB = valordouble;
            valordouble = BitConverter.ToDouble(buf, 96);
            Total7PorCientoNotasDB = valordouble;
            valordouble = BitConverter.ToDouble(buf, 104);
            Total10PorCientoNotasDB = valordouble;
            valordouble = BitConverter.ToDouble(buf, 112);
            Total15PorCientoNotasDB = valordouble;
            valordouble = BitConverter.ToDouble(buf, 120);
            TotalXPorCientoNotasDB = valordouble;
            valordouble = BitConverter.ToDouble(buf, 128);
            TotalISCNotasDB = valordouble;

            // The invoice ISC total sits at 136, after the debit-note block rather than next to
            // the other invoice totals at 24 to 72.
            valordouble = BitConverter.ToDouble(buf, 136);
            TotalISCFactura = valordouble;


            // The credit-note block spans 144 to 192 and has the same seven-field shape as the
            // debit-note block at 80 to 128.
            valordouble = BitConverter.ToDouble(buf, 144);
            TotalNotasCR = valordouble;

            valordouble = BitConverter.ToDouble(buf, 152);
            TotalExcentoNotasCR = valordouble;

            valordouble = BitConverter.ToDouble(buf, 160);
            Total7PorCientoNotasCR = valordouble;

            valordouble = BitConverter.ToDouble(buf, 168);
            Total10PorCientoNotasCR = valordouble;

            valordouble = BitConverter.ToDouble(buf, 176);
            Total15PorCientoNotasCR = valordouble;

            valordouble = BitConverter.ToDouble(buf, 184);
            TotalXPorCientoNotasCR = valordouble;

            valordouble = BitConverter.ToDouble(buf, 192);
            TotalISCNotasCR = valordouble;


            // The cash payment total is at 200, apart from the other nine payment totals that
            // start at 224. Its count is at 296, together with the other counts.
            valordouble = BitConverter.ToDouble(buf, 200);
            TotalPagosEfectivo = valordouble;

            // The credit-note and debit-note counts are 4-byte uints at 208 and 212. No field is
            // read from bytes 216 to 223, and the next double starts at 224.
            numero32 = BitConverter.ToUInt32(buf, 208);
            NumeroNotasCR = numero32;

            numero32 = BitConverter.ToUInt32(buf, 212);
            NumeroNotasDB = numero32;

            // Nine payment totals follow at 224, 232 and so on up to 288, in the same order as
            // their counts at 300 to 332.
            valordouble = BitConverter.ToDouble(buf, 224);
            TotalPagosTDebito = valordouble;

            valordouble = BitConverter.ToDouble(buf, 232);
            TotalPagosTCredito = valordouble;
            valordouble = BitConverter.ToDouble(buf, 240);
            TotalPagosCheque = valordouble;
            valordouble = BitConverter.ToDouble(buf, 248);
            TotalPagosClubes = valordouble;
            valordouble = BitConverter.ToDouble(buf, 256);
            TotalPagoBonos = valordouble;
            valordouble = BitConverter.ToDouble(buf, 264);
            TotalPagoCertificados = valordouble;
            valordouble = BitConverter.ToDouble(buf, 272);
            TotalPagosNCredito = valordouble;
            valordouble = BitConverter.ToDouble(buf, 280);
            TotalPagosOtros2 = valordouble;
            valordouble = BitConverter.ToDouble(buf, 288);
            TotalPagosOtros3 = valordouble;
            // Ten payment counts are packed 4 bytes apart from 296 to 332. Count k pairs with the
            // payment type of the k-th total, where cash is k = 0 and Otros3 is k = 9 at 332.
            numero32 = BitConverter.ToUInt32(buf, 296);
            NumPagosEfectivo = numero32;
            numero32 = BitConverter.ToUInt32(buf, 300);
            NumPagosTDebito = numero32;
            numero32 = BitConverter.ToUInt32(buf, 304);
            NumPagosTCredito = numero32;
            numero32 = BitConverter.ToUInt32(buf, 308);
            NumPagosCheque = numero32;
            numero32 = BitConverter.ToUInt32(buf, 312);
            NumPagosClubes = numero32;
            numero32 = BitConverter.ToUInt32(buf, 316);
            NumPagosBonos = numero32;
            numero32 = BitConverter.ToUInt32(buf, 320);
            NumPagosCertificados = numero32;
            numero32 = BitConverter.ToUInt32(buf, 324);
            NumPagosNCredito = numero32;
            numero32 = BitConverter.ToUInt32(buf, 328);
            NumPagosOtros2 = numero32;
            numero32 = BitConverter.ToUInt32(buf, 332);
            NumPagosOtros3 = numero32;
            // Fifteen calculated totals run from 336 to 448, in three groups of five: invoice,
            // then debit notes, then credit notes. Within each group the order is 7%, 10%, 15%, X%
            // and ISC, so the credit-note ISC value is at 336 + 14 × 8 = 448.
            valordouble = BitConverter.ToDouble(buf, 336);
            Total7PorCientoFacturaCalculado = valordouble;
            valordouble = BitConverter.ToDouble(buf, 344);
            Total10PorCientoFacturaCalculado = valordouble;
            valordouble = BitConverter.ToDouble(buf, 352);
            Total15PorCientoFacturaCalculado = valordouble;
            valordouble = BitConverter.ToDouble(buf, 360);
            TotalXPorCientoFacturaCalculado = valordouble;
            valordouble = BitConverter.ToDouble(buf, 368);
            TotalISCFacturaCalculado = valordouble;
            valordouble = BitConverter.ToDouble(buf, 376);
            Total7PorCientoNotasDBCalculado = valordouble;
            valordouble = BitConverter.ToDouble(buf, 384);
            Total10PorCientoNotasDBCalculado = valordouble;
            valordouble = BitConverter.ToDouble(buf, 392);
            Total15PorCientoNotasDBCalculado = valordouble;
            valordouble = BitConverter.ToDouble(buf, 400);
            TotalXPorCientoNotasDBCalculado = valordouble;
            valordouble = BitConverter.ToDouble(buf, 408);
            TotalISCNotasDBCalculado = valordouble;
            valordouble = BitConverter.ToDouble(buf, 416);
            Total7PorCientoNotasCRCalculado = valordouble;
            valordouble = BitConverter.ToDouble(buf, 424);
            Total10PorCientoNotasCRCalculado = valordouble;
            valordouble = BitConverter.ToDouble(buf, 432);
            Total15PorCientoNotasCRCalculado = valordouble;
            valordouble = BitConverter.ToDouble(buf, 440);
            TotalXPorCientoNotasCRCalculado = valordouble;
            valordouble = BitConverter.ToDouble(buf, 448);
            TotalISCNotasCRCalculado = valordouble;

            // The record ends with a double at 456 and a uint at 464. Its last byte is 467, which
            // sets the 468-byte minimum.
            valordouble = BitConverter.ToDouble(buf, 456);
            TotalDescuentos = valordouble;
            numero32 = BitConverter.ToUInt32(buf, 464);
            NumeroDescuentos = numero32;

        }

        /// <summary>
        /// Builds one "label=value" line per field. The tab counts in the labels make the '=' signs
        /// line up in a fixed-width console. Doubles and dates are formatted with the current
        /// culture, so decimal separators and date formats depend on the machine running it.
        /// </summary>
        public override string ToString()
        {
            StringBuilder temp = new StringBuilder();
            temp.AppendLine("Fecha Hora ultimo Z\t\t=" + FechaHoraUltimoZ.ToString());
            temp.AppendLine("Numero ultimo Z\t\t\t=" + NumeroUltimoZ.ToString());
            temp.AppendLine("Numero Factura Inicial\t\t=" + NumeroFacturaInicial.ToString());
            temp.AppendLine("Numero Factura Final\t\t=" + NumeroFacturaFinal.ToString());
            temp.AppendLine("Numero Facturas anuladas\t=" + NumeroFacturasAnuladas.ToString());
            temp.AppendLine("Numero Documentos No Fiscales\t=" + numDctosNoFiscales.ToString());

            temp.AppendLine("Total Descuento Factura\t\t=" + TotalDescuentoFacturas.ToString());
            temp.AppendLine("Total ventas factura\t\t=" + TotalVentasFacturas.ToString());
            temp.AppendLine("Total exento factura\t\t=" + TotalExcentoFactura.ToString());
            temp.AppendLine("Total 7% factura\t\t=" + Total7PorCientoFactura.ToString());
            temp.AppendLine("Total 10% factura\t\t=" + Total10PorCientoFactura.ToString());
            temp.AppendLine("Total 15% factura\t\t=" + Total15PorCientoFactura.ToString());
            temp.AppendLine("Total X% factura\t\t=" + TotalXPorCientoFactura.ToString());
            temp.AppendLine("Total ISC factura\t\t=" + TotalISCFactura.ToString());

            // The report lists each note count before its totals, although in the buffer the
            // counts come after all the note totals, at 208 and 212.
            temp.AppendLine("Numero de notas Debito\t\t=" + NumeroNotasDB.ToString());
            temp.AppendLine("Total notas debito\t\t=" + TotalNotasDB.ToString());
            temp.AppendLine("Total exento notas DB\t\t=" + TotalExcentoNotasDB.ToString());
            temp.AppendLine("Total 7% notas DB\t\t=" + Total7PorCientoNotasDB.ToString());
            temp.AppendLine("Total 10% notas DB\t\t=" + Total10PorCientoNotasDB.ToString());
            temp.AppendLine("Total 15% notas DB\t\t=" + Total15PorCientoNotasDB.ToString());
            temp.AppendLine("Total X% notas DB\t\t=" + TotalXPorCientoNotasDB.ToString());
            temp.AppendLine("Total ISC% notas DB\t\t=" + TotalISCNotasDB.ToString());

            temp.AppendLine("Numero Notas Credito\t\t=" + NumeroNotasCR.ToString());
            temp.AppendLine("Total Notas Credito\t\t=" + TotalNotasCR.ToString());
            temp.AppendLine("Total exento notas credito\t=" + TotalExcentoNotasCR.ToString());
            temp.AppendLine("Total 7% notas CR\t\t=" + Total7PorCientoNotasCR.ToString());
            temp.AppendLine("Total 10% notas CR\t\t=" + Total10PorCientoNotasCR.ToString());
            temp.AppendLine("Total 15% notas CR\t\t=" + Total15PorCientoNotasCR.ToString());
            temp.AppendLine("Total X% notas CR\t\t=" + TotalXPorCientoNotasCR.ToString());
            temp.AppendLine("Total ISC% notas CR\t\t=" + TotalISCNotasCR.ToString());
           
            // Payments are printed as total/count pairs, while the buffer stores all totals first
            // and all counts after them.
            temp.AppendLine("TotalPagosEfectivo\t\t=" + TotalPagosEfectivo.ToString());
            temp.AppendLine("NumPagosEfectivo\t\t=" + NumPagosEfectivo.ToString());
            temp.AppendLine("TotalPagosTDebito\t\t=" + TotalPagosTDebito.ToString());
            temp.AppendLine("NumPagosTDebito\t\t\t=" + NumPagosTDebito.ToString());
            temp.AppendLine("TotalPagosTCredito\t\t=" + TotalPagosTCredito.ToString());
            temp.AppendLine("NumPagosTCredito\t\t=" + NumPagosTCredito.ToString());
            temp.AppendLine("TotalPagosCheque\t\t=" + TotalPagosCheque.ToString());
            temp.AppendLine("NumPagosCheque\t\t\t=" + NumPagosCheque.ToString());
            temp.AppendLine("TotalPagosClubes\t\t=" + TotalPagosClubes.ToString());
            temp.AppendLine("NumPagosClubes\t\t\t=" + NumPagosClubes.ToString());
            temp.AppendLine("TotalPagoBonos\t\t\t=" + TotalPagoBonos.ToString());
            temp.AppendLine("NumPagosBonos\t\t\t=" + NumPagosBonos.ToString());
            temp.AppendLine("TotalPagoCertificados\t\t=" + TotalPagoCertificados.ToString());
            temp.AppendLine("NumPagosCertificados\t\t=" + NumPagosCertificados.ToString());
            temp.AppendLine("TotalPagosNCredito\t\t=" + TotalPagosNCredito.ToString());
            temp.AppendLine("NumPagosNCredito\t\t=" + NumPagosNCredito.ToString());
            temp.AppendLine("TotalPagosOtros2\t\t=" + TotalPagosOtros2.ToString());
            temp.AppendLine("NumPagosOtros2\t\t\t=" + NumPagosOtros2.ToString());
            temp.AppendLine("TotalPagosOtros3\t\t=" + TotalPagosOtros3.ToString());
            temp.AppendLine("NumPagosOtros3\t\t\t=" + NumPagosOtros3.ToString());
           
            temp.AppendLine("Total 7% facturaCalc\t\t=" + Total7PorCientoFacturaCalculado.ToString());
            temp.AppendLine("Total 10% facturaCalc\t\t=" + Total10PorCientoFacturaCalculado.ToString());
            temp.AppendLine("Total 15% facturaCalc\t\t=" + Total15PorCientoFacturaCalculado.ToString());
            temp.AppendLine("Total X% facturaCalc\t\t=" + TotalXPorCientoFacturaCalculado.ToString());
            temp.AppendLine("Total ISC facturaCalc\t\t=" + TotalISCFacturaCalculado.ToString());
            temp.AppendLine("Total 7% notas DBCalc\t\t=" + Total7PorCientoNotasDBCalculado.ToString());
            temp.AppendLine("Total 10% notas DBCalc\t\t=" + Total10PorCientoNotasDBCalculado.ToString());
            temp.AppendLine("Total 15% notas DBCalc\t\t=" + Total15PorCientoNotasDBCalculado.ToString());
            temp.AppendLine("Total X% notas DBCalc\t\t=" + TotalXPorCientoNotasDBCalculado.ToString());
            temp.AppendLine("Total ISC% notas DBCalc\t\t=" + TotalISCNotasDBCalculado.ToString());
            temp.AppendLine("Total 7% notas CRCalc\t\t=" + Total7PorCientoNotasCRCalculado.ToString());
            temp.AppendLine("Total 10% notas CRCalc\t\t=" + Total10PorCientoNotasCRCalculado.ToString());
            temp.AppendLine("Total 15% notas CRCalc\t\t=" + Total15PorCientoNotasCRCalculado.ToString());
            temp.AppendLine("Total X% notas CRCalc\t\t=" + TotalXPorCientoNotasCRCalculado.ToString());
            temp.AppendLine("Total ISC% notas CRCal\t\t=" + TotalISCNotasCRCalculado.ToString());
            // The discount count is printed before its total, the reverse of the buffer order,
            // where the double is at 456 and the uint at 464.
            temp.AppendLine("Numero descuentos\t\t=" + NumeroDescuentos.ToString());
            temp.AppendLine("Total Descuentos\t\t=" + TotalDescuentos.ToString());
            
            

            return temp.ToString();
        }

        // variables para el Z
        private DateTime FechaHoraUltimoZ;
        /// <summary>
        /// Until LoadArray runs, these hold zero and FechaHoraUltimoZ holds DateTime's default
        /// value.
        /// </summary>
        private uint NumeroUltimoZ;
        private uint NumeroFacturaInicial;
        /// <summary>
        /// Public, unlike its neighbours, so callers can read the last invoice number without
        /// parsing ToString output.
        /// </summary>
        public uint NumeroFacturaFinal;
        private uint NumeroFacturasAnuladas;
        private uint numDctosNoFiscales;
        

        /// <summary>
        /// Invoice totals in buffer order from 24 to 72. TotalISCFactura is declared here but read
        /// from 136.
        /// </summary>
        private double TotalDescuentoFacturas;
        private double TotalVentasFacturas;
        private double TotalExcentoFactura;
        private double Total7PorCientoFactura;
        private double Total10PorCientoFactura;
        private double Total15PorCientoFactura;
        private double TotalXPorCientoFactura;
        private double TotalISCFactura;

        /// <summary>
        /// Public debit-note count, loaded from offset 212.
        /// </summary>
        public uint NumeroNotasDB;


        private double TotalNotasDB;
        private double TotalExcentoNotasDB;
        private double Total7PorCientoNotasDB;
        private double Total10PorCientoNotasDB;
        private double Total15PorCientoNotasDB;
        private double TotalXPorCientoNotasDB;
        private double TotalISCNotasDB;

        /// <summary>
        /// Public credit-note count, loaded from offset 208.
        /// </summary>
        public uint NumeroNotasCR;
        private double TotalNotasCR;
        private double TotalExcentoNotasCR;
        private double Total7PorCientoNotasCR;
        private double Total10PorCientoNotasCR;
        private double Total15PorCientoNotasCR;
        private double TotalXPorCientoNotasCR;

        private double TotalISCNotasCR;


        /// <summary>
        /// Declared as total/count pairs per payment type, matching the report order but not the
        /// buffer layout.
        /// </summary>
        private double TotalPagosEfectivo;
        private uint NumPagosEfectivo;
        private double TotalPagosTDebito;
        private uint NumPagosTDebito;
        private double TotalPagosTCredito;
        private uint NumPagosTCredito;
        private double TotalPagosCheque;
        private uint NumPagosCheque;
        private double TotalPagosClubes;
        private uint NumPagosClubes;
        private double TotalPagoBonos;
        private uint NumPagosBonos;
        private double TotalPagoCertificados;
        private uint NumPagosCertificados;
        private double TotalPagosNCredito;
        private uint NumPagosNCredito;
        private double TotalPagosOtros2;
        private uint NumPagosOtros2;
        private double TotalPagosOtros3;
        private uint NumPagosOtros3;
        /// <summary>
        /// Declared in the same order as their buffer offsets, 336 to 448.
        /// </summary>
        private double Total7PorCientoFacturaCalculado;
        private double Total10PorCientoFacturaCalculado;
        private double Total15PorCientoFacturaCalculado;
        private double TotalXPorCientoFacturaCalculado;
        private double TotalISCFacturaCalculado;
        private double Total7PorCientoNotasDBCalculado;
        private double Total10PorCientoNotasDBCalculado;
        private double Total15PorCientoNotasDBCalculado;
        private double TotalXPorCientoNotasDBCalculado;
        private double TotalISCNotasDBCalculado;
        private double Total7PorCientoNotasCRCalculado;
        private double Total10PorCientoNotasCRCalculado;
        private double Total15PorCientoNotasCRCalculado;
        private double TotalXPorCientoNotasCRCalculado;
        private double TotalISCNotasCRCalculado;
        private uint NumeroDescuentos;
        private double TotalDescuentos;



    }
}
