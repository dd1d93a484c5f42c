using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Pelrivio.Seguranca.Net.ClassesInternas
{
    /// <summary>
    /// Leitura e gravação do arquivo INI ([Secao] chave=valor), sem distinção de maiúsculas.
    /// </summary>
    internal class IntRecuperaIni
    {
        private readonly string _arquivo;

        public IntRecuperaIni(string arquivo_)
        {
            _arquivo = arquivo_;
        }

        private int Localiza(List<string> linhas_, string chave_, string secao_, out int fimSecao_)
        {
            fimSecao_ = -1;
            var naSecao = false;
            for (var i = 0; i < linhas_.Count; i++)
            {
                var linha = linhas_[i].Trim();
                if (linha.StartsWith("[") && linha.IndexOf(']') > 0)
                {
                    if (naSecao) return -1;
                    naSecao = string.Equals(linha.Substring(1, linha.IndexOf(']') - 1).Trim(), secao_, StringComparison.OrdinalIgnoreCase);
                    if (naSecao) fimSecao_ = i + 1;
                    continue;
                }
                if (!naSecao || linha.Length == 0 || linha[0] == ';') continue;
                fimSecao_ = i + 1;
                var igual = linha.IndexOf('=');
                if (igual > 0 && string.Equals(linha.Substring(0, igual).Trim(), chave_, StringComparison.OrdinalIgnoreCase))
                    return i;
            }
            return -1;
        }

        private List<string> Linhas() => File.Exists(_arquivo) ? new List<string>(File.ReadAllLines(_arquivo, Encoding.Default)) : new List<string>();

        /// <summary> Valor da chave, ou vazio quando não existe. </summary>
        public string Read(string chave_, string secao_)
        {
            var linhas = Linhas();
            var i = Localiza(linhas, chave_, secao_, out _);
            return i < 0 ? string.Empty : linhas[i].Substring(linhas[i].IndexOf('=') + 1).Trim();
        }

        public void Write(string chave_, string valor_, string secao_)
        {
            var linhas = Linhas();
            var i = Localiza(linhas, chave_, secao_, out var fimSecao);
            var linha = chave_ + "=" + valor_;
            if (i >= 0) linhas[i] = linha;
            else if (fimSecao >= 0) linhas.Insert(fimSecao, linha);
            else { linhas.Add("[" + secao_ + "]"); linhas.Add(linha); }
            File.WriteAllLines(_arquivo, linhas, Encoding.Default);
        }
    }
}
