/*
 * Searches logged XML files for one NFC-e number, store and register, day by day from the first of
 * the current month back through the three previous months. On the first match it copies the file
 * into the store's pending-processing folder, starts pending processing and returns true. It
 * returns false when nothing is found.
 */
using System;
using System.Runtime.Serialization;
using VelleTo;
using DorveTo.Model.NFCe;
using EvneNex;
using EvneNex.Entities.Vendas;
using EvneNex.Model;

namespace DorveTo.Model
{
    public partial class WsNFCe
    {
        public static bool ProcessarSaltoUtilizado(int loja, string caixa, long numNFCe)
        {
            int i = 0;
            bool achou = false;
            try
            {
                var pasta = clsGeralBM.RetornaDiretorioBaseINI() + "WSLINEAR\\NFCe\\PendenteProcessamento\\LJ" + loja.ToString("000");
                Util.CriarLog("Pasta pendente processamento: " + pasta, "WsNFCe", "ProcessarSaltoUtilizado");
                int mes = Convert.ToInt32(Convert.ToDateTime(DateTime.Now).ToString("MM"));
                int ano = DateTime.Now.Year;
                // Four passes cover the current month and the three before it, e.g. starting in
                // February 2024: Feb, Jan, Dec 2023, Nov 2023.
                for (; i <= 3; i++)
                {
                    int dia = 1;
                    while (dia <= Convert.ToInt32(DateTime.DaysInMonth(ano, mes)) && !achou)
                    {
                        var data = Convert.ToDateTime(ano + "-" + mes.ToString("00") + "-" + dia.ToString("00"));
                        var arqs = Util.LocalizarXMLLOGs(loja, data, int.Parse(caixa), 0, numNFCe);
                        if (arqs != null && arqs.Count > 0)
                        {
                            foreach (var arq in arqs)
                            {
                                var nomeArq = arq.Name;
                                Util.CriarLog("Arquivo encontrado: " + nomeArq, "clsGeralPainel", "ProcessarSaltoUtilizado");
                                if (arq.Extension == ".xml")
                                {
                                    // This reduces to the index of the first dot, so "123.xml"
                                    // with caixa "5" becomes "123.xml.5".
                                    var posAnterior = nomeArq.Length - (nomeArq.Length - nomeArq.IndexOf("."));
                                    nomeArq = nomeArq.Substring(0, posAnterior) + ".xml." + caixa;
                                }

                                // An existing copy is left as is but still counts as found.
                                if (!System.IO.File.Exists(pasta + "\\" + nomeArq))
                                {
                                    System.IO.File.Copy(arq.FullName, pasta + "\\" + nomeArq);
                                }
                                achou = true;

                                MonitorNFCe.WSProcessarPendente_Processamento("");

                                // Returns inside the loop, so only the first matched file is
                                // handled.
                                return achou;
                            }
                        }

                        dia++;
                    }

                    mes--;
                    if (mes < 1)
                    {
                        mes = 12;
                        ano--;
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures such as a non-numeric caixa or a copy error are logged, and the method
                // returns achou as it stood, so an exception raised after achou is set still
                // returns true.
                Util.CriarLog("Falha ao encontrar arquivo Salto: " + ex.Message + " / " + ex.StackTrace, "clsGeralPainel", "ProcessarSaltoUtilizado");
            }

            return achou;
        }
    }
}
