/*
 * Writes a downloaded order's text to a file inside the branch's configured directory. The
 * constructor keeps the name, content and Configuracao. CriarArquivo resolves the destination path
 * and throws if the directory is missing or if the name would land outside it. It writes the
 * content only when no file of that name exists yet.
 */
using MideZo.Model.I2;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using EvneNex.DB;
using static EvneNex.Repositorio;

namespace MideZo.Model.I2
{
    public class ArquivoXml
    {
        public string Conteudo { get; set; }
        public string Nome { get; set; }
        public Configuracao Config { get; set; }

        public ArquivoXml(string nome, string conteudo, Configuracao config)
        {
            Conteudo = conteudo;
            Nome = nome;
            Config = config;
        }

        public void CriarArquivo()
        {
            if (Directory.Exists(Config.DiretorioArquivos))
            {
                // The base is made absolute and given a trailing separator so the prefix test
                // below matches whole folder names. Without it, "..\pedidos2\x.xml" under
                // "C:\pedidos" would resolve to "C:\pedidos2\x.xml" and still start with
                // "C:\pedidos".
                string diretorioBase = Path.GetFullPath(Config.DiretorioArquivos);
                if (!diretorioBase.EndsWith(Path.DirectorySeparatorChar.ToString()))
                {
                    diretorioBase += Path.DirectorySeparatorChar;
                }
                string destino = Path.GetFullPath(Path.Combine(diretorioBase, Nome));
                // An equal length means the name resolved to the directory itself, for example
                // when Nome is empty.
                if (!destino.StartsWith(diretorioBase, StringComparison.OrdinalIgnoreCase) || destino.Length == diretorioBase.Length)
                {
                    throw new Exception($"Nome de arquivo inválido para gravar o pedido {Nome}, empresa {Config.CodigoEmpresa}.");
                }
                // An existing file is kept as it is and no error is raised, so downloading the
                // same order twice leaves the first copy on disk.
                if (!File.Exists(destino))
                {
                    File.WriteAllText(destino, Conteudo);
                }
            }
            else
            {
                throw new Exception($"Caminho do parâmetro ECOMMERCE_CAMINHO não encontrado para gravar o pedido {Nome}, empresa {Config.CodigoEmpresa}.");
            }
        }
    }



}
