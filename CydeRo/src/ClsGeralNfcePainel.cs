using System;
using System.Collections.Generic;
using System.Linq;
using CydeRo;
using CydeRo.Forms;
using CydeRo.Model.AnaliseVendas;
using CydeRo.Services;
using EvneNex;
using EvneNex.Model;

namespace ConsomeWS
{
    /// <summary>
    /// Métodos de clsGeralNFCe usados pela linha de comando do painel (Program): contagens
    /// escritas no console de quem chamou e as telas de Inutilização e Análise Fiscal.
    /// </summary>
    public partial class clsGeralNFCe
    {
        private static AnaliseDeVendas _formAnaliseDeVendas;

        /// <summary>
        /// Escreve no console a quantidade de saltos de numeração da filial no mês da data.
        /// </summary>
        public int GravarValorRegistrosInutilizacao(string strdata, int Filial)
        {
            DateTime data = Convert.ToDateTime(strdata);
            int registros = _inutilizacaoService.PesquisarSaltosNumeracao(Filial, data, false).Count;
            Console.WriteLine(registros);
            return registros;
        }

        /// <summary>
        /// Escreve no console quantos documentos do dia (todos os caixas da filial) caem em alguma
        /// das categorias marcadas (1), com as mesmas regras dos filtros da Análise Fiscal.
        /// </summary>
        public int GravarValorRegistrosDivergencia(string strdata, int Filial, int efetivos, int cancelados, int inutilizados,
            int entradaDevolucao, int rejeitados, int divergenciaTotal, int semRelacionado)
        {
            DateTime data = Convert.ToDateTime(strdata);
            var repositorio = new AnaliseVendasRepository();
            var detalhes = new List<DetalheCFeVsRvResultado>();
            foreach (Caixa caixa in repositorio.ObterCaixasPorFilialAsync(Filial).Result)
                detalhes.AddRange(repositorio.ObterDetalheAnaliseAsync(data, Filial, caixa.Numero).Result);

            int registros = detalhes.Count(det =>
                (cancelados == 1 && det.CodSit == 2) ||
                (efetivos == 1 && !(det.CodSit == 2 || det.CodSit == 5 ||
                    det.DivergRejeicao == 1 || det.EntDevolucao == 1 ||
                    det.DivergPis == 1 || det.DivergTrib == 1 ||
                    det.DivergCfeFaltante == 1)) ||
                (inutilizados == 1 && det.CodSit == 5) ||
                (rejeitados == 1 && det.DivergRejeicao == 1) ||
                (divergenciaTotal == 1 && (det.DivergPis == 1 || det.DivergTrib == 1)) ||
                (entradaDevolucao == 1 && det.EntDevolucao == 1) ||
                (semRelacionado == 1 && det.DivergCfeFaltante == 1));

            Console.WriteLine(registros);
            return registros;
        }

        /// <summary>
        /// Abre a tela de Inutilização; com data, já pesquisa os saltos da filial no mês.
        /// </summary>
        public bool AbrirTelaInutilizacao(string strdata, int Filial)
        {
            using (Inutilizacao frmInutilizacao = string.IsNullOrEmpty(strdata)
                       ? new Inutilizacao()
                       : new Inutilizacao(Filial, Convert.ToDateTime(strdata)))
            {
                frmInutilizacao.ShowDialog();
            }
            return true;
        }

        /// <summary>
        /// Prepara a Análise Fiscal do dia e filial (apenas manutenções pendentes) e devolve a
        /// quantidade de dias/caixas listados.
        /// </summary>
        public int RegistrosAnaliseDeVendas(string strdata, int Filial)
        {
            DateTime data = Convert.ToDateTime(strdata);
            _formAnaliseDeVendas?.Dispose();
            _formAnaliseDeVendas = new AnaliseDeVendas();
            _formAnaliseDeVendas.ConfigurarTelaPelosParametros(new ParametrosAnaliseVendas
            {
                DataInicio = data,
                DataFim = data,
                CodigoFilial = Filial,
                ApenasManutencaoPendente = true
            });
            ResultadoAnaliseVendas resultado = _formAnaliseDeVendas.ExecutarPesquisaAsync().Result;
            return resultado?.Resultados.Count ?? 0;
        }

        public bool AbrirTelaAnaliseDeVendas()
        {
            if (_formAnaliseDeVendas == null || _formAnaliseDeVendas.IsDisposed)
                _formAnaliseDeVendas = new AnaliseDeVendas();
            _formAnaliseDeVendas.ShowDialog();
            return true;
        }
    }
}
