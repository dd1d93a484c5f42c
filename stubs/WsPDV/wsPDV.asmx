<%@ WebService Language="C#" Class="WsPDV.Servico" %>
// Stand-in for the till's WSPDV SOAP server (namespace tempuri.org), run by the maker and not in the
// repo: the three operations VelleTo's clsWsPDV calls. Each keeps what it gets in the folder the
// server was started with: log lines in LogErro.txt, till data lines in DADOSCX.txt, files under
// arquivos/.
using System;
using System.IO;
using System.Web.Services;

namespace WsPDV
{
    [WebService(Namespace = "http://tempuri.org/")]
    public class Servico : WebService
    {
        private static string Pasta => Environment.GetEnvironmentVariable("WSPDV_PASTA");

        private static void Gravar(string arquivo, params object[] campos)
        {
            Directory.CreateDirectory(Pasta);
            File.AppendAllText(Path.Combine(Pasta, arquivo), string.Join("\t", campos) + Environment.NewLine);
        }

        [WebMethod]
        public bool Inserir_LogErro(string strErr, string Desc, int Linha, string Modulo, string Rotina, int Usuario, string NomeComp, int nCaixa, int iFilial, ref string retWS)
        {
            Gravar("LogErro.txt", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), iFilial, nCaixa, strErr, Desc, Linha, Modulo, Rotina, Usuario, NomeComp);
            return true;
        }

        [WebMethod]
        public bool ProcessarDADOSCX(int nCaixa, int iFilial, string sLinha, ref string strErros)
        {
            Gravar("DADOSCX.txt", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), iFilial, nCaixa, sLinha);
            strErros = "";
            return true;
        }

        /// <summary>Stores the file under arquivos/ by its name and answers the path it was stored at.</summary>
        [WebMethod]
        public string UploadArquivo(string nomeDoArquivo, byte[] arquivoByte)
        {
            string destino = Path.Combine(Pasta, "arquivos", Path.GetFileName(nomeDoArquivo.Replace('\\', '/')));
            Directory.CreateDirectory(Path.GetDirectoryName(destino));
            File.WriteAllBytes(destino, arquivoByte ?? new byte[0]);
            return destino;
        }
    }
}
