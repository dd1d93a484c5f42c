using System;
using Newtonsoft.Json;
using ZenbeZo.Core.Cupom;

namespace ZenbeZo.Core.Example
{
    /// <summary>
    /// ZenbeZoCore.Example.exe empresa cupom caixa: asks the store's API (UrlApi of
    /// {drive root}\projetos\quadatro\quadatro.ini) for the receipt and prints its items as JSON.
    /// </summary>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            if (args.Length < 3)
            {
                Console.Error.WriteLine("uso: ZenbeZoCore.Example empresa cupom caixa");
                return 2;
            }

            try
            {
                var cupom = new CupomService().RecuperarCupom(int.Parse(args[0]), int.Parse(args[1]), int.Parse(args[2]));
                Console.WriteLine(JsonConvert.SerializeObject(cupom, Formatting.Indented));
                return 0;
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.GetBaseException().Message);
                return 1;
            }
        }
    }
}
