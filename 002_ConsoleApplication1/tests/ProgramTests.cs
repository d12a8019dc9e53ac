/*
 * Drives Program.Main end to end on hand-built binary blocks and checks the text it prints. Each
 * test fills a byte array at fixed offsets, and Run writes it to a temporary file, calls Main with
 * that path and captures the console output. The result is the exit code, a newline, then the
 * listing, so the checks can look at both.
 */
using System;
using System.IO;
using System.Text;
using ConsoleApplication1;
using Xunit;

public class ProgramTests
{
    // 2026-12-15 13:45:30 packed as the printer keeps its dates.
    const uint Fecha = (46u << 25) | (12u << 21) | (15u << 16) | (13u << 11) | (45u << 5) | 15u;

    static string Run(byte[] block, params string[] args)
    {
        // Main reads its input from a path, so the block goes through a real file.
        string file = Path.GetTempFileName();
        File.WriteAllBytes(file, block);
        StringWriter salida = new StringWriter();
        TextWriter anterior = Console.Out;
        Console.SetOut(salida);
        try
        {
            // The file path goes in as the second argument. For example, "doc", "32" becomes
            // "doc", path, "32". This needs at least the mode in args.
            string[] todos = new string[args.Length + 1];
            todos[0] = args[0];
            todos[1] = file;
            Array.Copy(args, 1, todos, 2, args.Length - 1);
            // Line endings are changed to "\n" so the expected lines match on any platform.
            return Program.Main(todos) + "\n" + salida.ToString().Replace("\r\n", "\n");
        }
        finally
        {
            // Restoring Console.Out and deleting the file in finally keeps later tests off the
            // captured writer, even when an assertion throws.
            Console.SetOut(anterior);
            File.Delete(file);
        }
    }

    /// <summary>
    /// BitConverter writes in the machine's byte order, so the blocks follow the byte order of the
    /// host running the tests.
    /// </summary>
    static void Put(byte[] buf, int at, uint value) { BitConverter.GetBytes(value).CopyTo(buf, at); }
    static void Put(byte[] buf, int at, double value) { BitConverter.GetBytes(value).CopyTo(buf, at); }

    [Fact]
    public void ZListsTheCountersOfTheBlock()
    {
        // 468 bytes is the size this test treats as a full Z block; the short-block test uses one
        // byte less.
        byte[] z = new byte[468];
        Put(z, 0, Fecha);
        Put(z, 4, 7u);
        Put(z, 8, 101u);
        Put(z, 12, 142u);
        Put(z, 48, 1234.5);
        Put(z, 200, 980.25);
        Put(z, 208, 3u);
        Put(z, 212, 2u);
        Put(z, 296, 41u);
        Put(z, 456, 12.75);
        Put(z, 464, 5u);

        string listado = Run(z, "z");

        Assert.StartsWith("0\n", listado);
        // Expected values are built by string concatenation, so dates and doubles use the same
        // culture formatting that Main's output uses.
        Assert.Contains("Fecha Hora ultimo Z\t\t=" + new DateTime(2026, 12, 15, 13, 45, 30), listado);
        Assert.Contains("Numero ultimo Z\t\t\t=7\n", listado);
        Assert.Contains("Numero Factura Inicial\t\t=101\n", listado);
        Assert.Contains("Numero Factura Final\t\t=142\n", listado);
        Assert.Contains("Total 7% factura\t\t=" + 1234.5, listado);
        Assert.Contains("TotalPagosEfectivo\t\t=" + 980.25, listado);
        Assert.Contains("NumPagosEfectivo\t\t=41\n", listado);
        Assert.Contains("Numero Notas Credito\t\t=3\n", listado);
        Assert.Contains("Numero de notas Debito\t\t=2\n", listado);
        Assert.Contains("Numero descuentos\t\t=5\n", listado);
        Assert.Contains("Total Descuentos\t\t=" + 12.75, listado);
    }

    [Fact]
    public void DocListsTheBlockThatStartsAtTheOffset()
    {
        const int offset = 32;
        byte[] doc = new byte[offset + 424];
        // Filling the prefix with 0xFF means the expected values can only appear if decoding
        // starts at the given offset.
        for (int i = 0; i < offset; i++) doc[i] = 0xFF;
        doc[offset] = 1;
        Encoding.ASCII.GetBytes("COMERCIAL ANDINA").CopyTo(doc, offset + 1);
        Put(doc, offset + 124, 88u);
        Put(doc, offset + 128, Fecha);
        Encoding.ASCII.GetBytes("SER0001").CopyTo(doc, offset + 132);
        Put(doc, offset + 152, 204u);
        Put(doc, offset + 164, 3u);
        Put(doc, offset + 216, 345.5);
        Put(doc, offset + 240, 300.0);
        Put(doc, offset + 272, 400.0);
        Put(doc, offset + 352, 1u);
        Put(doc, offset + 416, 9.5);

        string listado = Run(doc, "doc", offset.ToString());

        Assert.StartsWith("0\n", listado);
        Assert.Contains("Tipo Documento\t\t\t=1\n", listado);
        Assert.Contains("Razon Social Comprador\t\t=COMERCIAL ANDINA\n", listado);
        Assert.Contains("Numero Factura Referencia\t=88\n", listado);
        Assert.Contains("Fecha Factura Referencia\t=" + new DateTime(2026, 12, 15, 13, 45, 30), listado);
        Assert.Contains("Serial Fiscal\t\t\t=SER0001\n", listado);
        // This field's bytes stay zero, and DateTime.MinValue matches TacoFechaConvert's result
        // for 0.
        Assert.Contains("OpenDoc Fecha Documento\t\t=" + DateTime.MinValue, listado);
        Assert.Contains("OpenDoc Numero Documento\t=204\n", listado);
        Assert.Contains("DocVars Numero Items Documento\t=3\n", listado);
        Assert.Contains("Resumen Total General Documento\t=" + 345.5, listado);
        Assert.Contains("Total 7 % Documento\t\t=" + 300.0, listado);
        Assert.Contains("Total Pagos Efectivo\t\t=" + 400.0, listado);
        Assert.Contains("Numero de pagos Efectivo\t=1\n", listado);
        Assert.Contains("Total X % Calculado\t\t=" + 9.5, listado);
    }

    [Fact]
    public void ShortBlockPrintsTheErrorAndExitsOne()
    {
        string listado = Run(new byte[467], "z");

        Assert.StartsWith("1\n", listado);
        Assert.DoesNotContain("Numero", listado);
        // Besides "1\n", some text must follow, which is the printed exception message.
        Assert.True(listado.Length > 3);
    }
}
