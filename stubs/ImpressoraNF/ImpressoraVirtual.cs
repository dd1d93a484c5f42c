// Plain stand-in for the receipt printers (Bematech, Elgin, PrinterID) and their vendor DLLs, which
// are devices: each printer is a text file, <folder>/<model>.txt, that receives what would be
// printed. The folder is the environment variable IMPRESSORA_NF_DIR, else "impressora" beside the
// program. The drawer is reported closed.
using System;
using System.IO;

namespace ImpressoraNF
{
    public static class ImpressoraVirtual
    {
        private static readonly object _trava = new object();

        public static string Pasta =>
            Environment.GetEnvironmentVariable("IMPRESSORA_NF_DIR") is string p && p != ""
                ? p
                : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "impressora");

        public static string Porta { get; private set; } = "";

        public static string Arquivo(string modelo) => Path.Combine(Pasta, modelo + ".txt");

        public static bool Abrir(string modelo, string porta)
        {
            Directory.CreateDirectory(Pasta);
            Porta = porta ?? "";
            return true;
        }

        public static bool Fechar() { Porta = ""; return true; }

        public static bool Imprimir(string modelo, string texto)
        {
            lock (_trava)
            {
                Directory.CreateDirectory(Pasta);
                File.AppendAllText(Arquivo(modelo), texto ?? "");
            }
            return true;
        }

        public static bool Cortar(string modelo) => Imprimir(modelo, Environment.NewLine + "----- corte -----" + Environment.NewLine);

        public static bool ImprimirQRCode(string modelo, string dados) => Imprimir(modelo, "[QRCODE " + dados + "]" + Environment.NewLine);

        public static bool AbrirGaveta(string modelo) => Imprimir(modelo, "[GAVETA]" + Environment.NewLine);

        /// <summary>0: drawer closed.</summary>
        public static int StatusGaveta() => 0;
    }
}
