using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace EvneNex.DB
{
    /// <summary>
    /// Leitura e gravação de arquivos INI ([Secao] chave=valor). Secoes e chaves sem distinção de
    /// maiúsculas/minúsculas; o arquivo é lido a cada chamada, de modo que vários objetos sobre o
    /// mesmo arquivo enxergam as gravações uns dos outros.
    /// </summary>
    public class ArquivoIni : IDisposable
    {
        private readonly string _caminho;

        public ArquivoIni(string caminhoArquivoIni)
        {
            _caminho = caminhoArquivoIni;
        }

        private List<string> Linhas()
        {
            return File.Exists(_caminho) ? new List<string>(File.ReadAllLines(_caminho, Encoding.Default)) : new List<string>();
        }

        private static bool EhSecao(string linha, out string nome)
        {
            var l = linha.Trim();
            nome = l.Length > 1 && l[0] == '[' && l.IndexOf(']') > 0 ? l.Substring(1, l.IndexOf(']') - 1).Trim() : null;
            return nome != null;
        }

        /// <summary>
        /// Índice da linha da chave dentro da seção (ou -1); fimSecao recebe o índice após a última
        /// linha da seção (-1 se a seção não existe).
        /// </summary>
        private static int Localiza(List<string> linhas, string chave, string secao, out int fimSecao)
        {
            fimSecao = -1;
            var naSecao = false;
            for (var i = 0; i < linhas.Count; i++)
            {
                if (EhSecao(linhas[i], out var nome))
                {
                    if (naSecao) return -1;
                    naSecao = string.Equals(nome, secao, StringComparison.OrdinalIgnoreCase);
                    if (naSecao) fimSecao = i + 1;
                    continue;
                }
                if (!naSecao) continue;
                var l = linhas[i].Trim();
                if (l.Length == 0 || l[0] == ';' || l[0] == '#') continue;
                fimSecao = i + 1;
                var igual = l.IndexOf('=');
                if (igual > 0 && string.Equals(l.Substring(0, igual).Trim(), chave, StringComparison.OrdinalIgnoreCase))
                    return i;
            }
            return -1;
        }

        public string Read(string key, string section = null, string defaultValue = "")
        {
            var linhas = Linhas();
            var i = Localiza(linhas, key, section ?? string.Empty, out _);
            if (i < 0) return defaultValue ?? string.Empty;
            var valor = linhas[i].Substring(linhas[i].IndexOf('=') + 1).Trim();
            if (valor.Length > 1 && (valor[0] == '"' || valor[0] == '\'') && valor[valor.Length - 1] == valor[0])
                valor = valor.Substring(1, valor.Length - 2);
            return valor;
        }

        public void Write(string key, string value, string section = null)
        {
            section = section ?? string.Empty;
            var linhas = Linhas();
            var i = Localiza(linhas, key, section, out var fimSecao);
            var linha = key + "=" + value;
            if (i >= 0)
                linhas[i] = linha;
            else if (fimSecao >= 0)
                linhas.Insert(fimSecao, linha);
            else
            {
                linhas.Add("[" + section + "]");
                linhas.Add(linha);
            }
            File.WriteAllLines(_caminho, linhas, Encoding.Default);
        }

        public bool KeyExists(string key, string section = null)
        {
            return Localiza(Linhas(), key, section ?? string.Empty, out _) >= 0;
        }

        public void Close()
        {
        }

        public void Dispose()
        {
        }
    }
}
