using System;
using System.Collections.Generic;
using CydeRo.Model;
using EvneNex.Model;

namespace CydeRo.Services
{
    /// <summary>
    /// Envia ao serviço WSLinear, faixa a faixa, o pedido de recriação no PDV do XML, do RV e
    /// do TF de cada número de um salto (manutenção "recriar arquivo", por número do documento).
    /// </summary>
    public class RecriarFaixaInutilizacaoService
    {
        public class ResultadoEnvio
        {
            public int FaixasEnviadas { get; set; }
            public List<string> Erros { get; } = new List<string>();
        }

        public ResultadoEnvio EnviarFaixasParaRecriacao(List<WSLacuna> faixas, DateTime mesReferencia, IProgress<int> progresso)
        {
            var resultado = new ResultadoEnvio();
            DateTime inicio = new DateTime(mesReferencia.Year, mesReferencia.Month, 1);
            int enviadas = 0;

            foreach (WSLacuna faixa in faixas)
            {
                string erro = null;
                foreach (FrmPainel.TipoArquivoRecriar tipoArquivo in Enum.GetValues(typeof(FrmPainel.TipoArquivoRecriar)))
                {
                    var filtros = new WSFiltros
                    {
                        loja = faixa.nLojaNFCe.ToString(),
                        tipoProcessamento = (int)tipoArquivo,
                        tipoConsulta = (int)FrmPainel.tipoPesquisa.porNumeroDocumento,
                        numeroInicial = faixa.lNumNFCeIni,
                        numeroFinal = faixa.lNumNFCeFin,
                        dataInicio = inicio.ToString("yyyy-MM-dd"),
                        dataFinal = inicio.AddMonths(1).AddDays(-1).ToString("yyyy-MM-dd")
                    };
                    filtros.caixa.Add(faixa.nCaixa);

                    object retorno = null;
                    object retWS = null;
                    if (!clsGeralPainel.WsProcessarManutencaoRegistros(filtros, ref retorno, ref retWS, tipoManutencaoRegistros.RecriarXMLFaltante, TipoExecProcessamento.Manual))
                        erro = "Serviço WSLinear não respondeu";
                    else if (retorno != null && ((dynamic)retorno).cStat != null)
                        erro = ((dynamic)retorno).cStat + " - " + ((dynamic)retorno).xMotivo;
                    if (erro != null) break;
                }

                if (erro == null)
                    resultado.FaixasEnviadas++;
                else
                    resultado.Erros.Add($"Caixa {faixa.nCaixa:000} série {faixa.iSerieNFCe:000} faixa {faixa.lNumNFCeIni}-{faixa.lNumNFCeFin}: {erro}");
                progresso?.Report(++enviadas);
            }
            return resultado;
        }
    }
}
