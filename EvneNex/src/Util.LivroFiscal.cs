using System;
using System.Collections.Generic;
using EvneNex.Model;
using LinearEstruturaXML.NFE.Utils;

namespace EvneNex
{
    public static partial class Util
    {
        /// <summary>
        /// Pasta do livro fiscal (subpastas nfcexml, cfexml, nfcerv, nfcervinv) dentro do diretório
        /// base do sistema.
        /// </summary>
        public static string livroFiscalPath => clsGeralBM.RetornaDiretorioBase() + "LivroFiscal\\";

        /// <summary>
        /// Lê o XML como T; em erro, registra no log (e em logGuard) e devolve null.
        /// </summary>
        public static T Deserializa<T>(string xml, LogGuard logGuard) where T : class, new()
        {
            try
            {
                return FunctionNFe.DeserializarNFe<T>(xml);
            }
            catch (Exception ex)
            {
                logGuard?.Registrar(ex.Message);
                CriarLog("Erro ao ler XML como " + typeof(T).Name + ": " + ex.Message, "Util", "Deserializa");
                return null;
            }
        }

        /// <summary>
        /// Grava o documento (classe do XML da NFC-e/CF-e) no caminho.
        /// </summary>
        public static bool SalvarXML(object documento, string StrPath)
        {
            return documento != null && SalvarXML(Serializar(documento).OuterXml, StrPath);
        }
    }
}

namespace EvneNex.Model
{
    /// <summary>
    /// Guarda os erros de uma série de leituras de XML, para que quem lê possa seguir adiante e
    /// consultá-los no fim.
    /// </summary>
    public class LogGuard
    {
        public List<string> Erros { get; } = new List<string>();

        public void Registrar(string erro)
        {
            Erros.Add(erro);
        }
    }
}
