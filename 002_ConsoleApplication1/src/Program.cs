using System;
using System.IO;

namespace ConsoleApplication1
{
    /// <summary>
    /// "z FILE" lists the Z counters block held in FILE; "doc FILE [OFFSET]" lists the document
    /// block that starts at OFFSET (0 when absent).
    /// </summary>
    public class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 2 || (args[0] != "z" && args[0] != "doc"))
            {
                Console.WriteLine("Uso: ConsoleApplication1 z ARCHIVO | doc ARCHIVO [DESPLAZAMIENTO]");
                return 1;
            }

            try
            {
                byte[] buf = File.ReadAllBytes(args[1]);
                if (args[0] == "z")
                {
                    ContadoresFiscales contadores = new ContadoresFiscales();
                    contadores.LoadArray(buf);
                    Console.Write(contadores.ToString());
                }
                else
                {
                    DocVars doc = new DocVars();
                    doc.LoadArray(buf, args.Length > 2 ? int.Parse(args[2]) : 0);
                    Console.Write(doc.ToString());
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return 1;
            }
            return 0;
        }
    }
}
