using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Text;
using System.Threading.Tasks;
using CydeRo.Interfaces;
using CydeRo.Model;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex.Model.DTOs;
using EvneNex.Services;
using LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao;
using MySql.Data.MySqlClient;
using Newtonsoft.Json;

namespace CydeRo.Services
{
    /// <summary>
    /// Processos de inutilização do painel: a inutilização é pedida ao serviço WSLinear
    /// (WsNFCe/Inutilizar); as atualizações que a seguem gravam a situação na tabela mensal
    /// wslinearMMyy_arqs e em wslinear_processamento.
    /// </summary>
    public class WSProcessosService : IWSProcessosService
    {
        private readonly IWebRequestService _webRequestService;

        public WSProcessosService(IWebRequestService webRequestService)
        {
            _webRequestService = webRequestService;
        }

        public TopWsResponseDto<retInutNFe> InutilizarFaixaXML(InutilizacaoDto dadosInutilizacao)
        {
            string retornoWS = "";
            byte[] json = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(dadosInutilizacao));
            return _webRequestService.WRequest<TopWsResponseDto<retInutNFe>>(Url("WsNFCe/Inutilizar"), json, "application/json", "POST", ref retornoWS);
        }

        public Task<bool> InitWsEnvioNFe()
        {
            return Task.Run(() =>
            {
                string retorno = "";
                return clsGeralPainel.TesteWSLinear(ref retorno);
            });
        }

        public Task<RetornoWsProcessos> InutilizarFaixaAsync(InutilizacaoDto dadosInutilizacao)
        {
            return Task.Run(() =>
            {
                TopWsResponseDto<retInutNFe> retorno = InutilizarFaixaXML(dadosInutilizacao);
                var resultado = new RetornoWsProcessos { Xml = retorno?.Xml };
                if (retorno?.Response?.infInut != null)
                {
                    resultado.Response = new RetornoInutilizacao();
                    resultado.Response.infInut.cStat = retorno.Response.infInut.cStat.ToString();
                    resultado.Response.infInut.xMotivo = retorno.Response.infInut.xMotivo;
                    resultado.Response.infInut.nProt = retorno.Response.infInut.nProt;
                }
                return resultado;
            });
        }

        public Task<RetornoWsProcessos> AtualizaTopWsAsync(TopWs topWs, int tipo)
        {
            return Task.Run(() =>
            {
                int registros = Executar("update " + TabelaMes(topWs.DataEmissaoNFCe) +
                                         " set status_arq = 4, WsNProt_trans = @protocolo, WsxMotivo = @motivo" +
                                         " where loja = @loja and caixa = @caixa and serie = @serie and num_nfce = @numero",
                    TabelaMes(topWs.DataEmissaoNFCe), ("@protocolo", topWs.TopCupomFiscalChave), ("@motivo", topWs.TopCupomFiscalDetalhado ?? ""),
                    ("@loja", topWs.LojaNFCe), ("@caixa", topWs.CaixaNFCe), ("@serie", Convert.ToInt32(topWs.SerieNFCe)), ("@numero", topWs.NumNota));

                var resultado = new RetornoWsProcessos { Message = registros.ToString(), Response = new RetornoInutilizacao() };
                resultado.Response.infInut.cStat = topWs.TopCupomFiscal == "I" ? "102" : "";
                resultado.Response.infInut.xMotivo = topWs.TopCupomFiscalDetalhado;
                resultado.Response.infInut.nProt = topWs.TopCupomFiscalChave;
                return resultado;
            });
        }

        public Task<RetornoWsProcessos> AtualizarMonitAsync(string caixa, string loja, string mesAno, string numeroInicial)
        {
            return Task.Run(() =>
            {
                string tabela = TabelaMes(MesAno(mesAno));
                int registros = Executar("update " + tabela + " set status_arq = 4 where loja = @loja and caixa = @caixa and num_nfce = @numero",
                    tabela, ("@loja", loja), ("@caixa", caixa), ("@numero", numeroInicial));
                return new RetornoWsProcessos { Message = registros.ToString() };
            });
        }

        public Task<RetornoWsProcessos> AtualizarProcessosXMLAsync(string caixa, string loja, string mesAno, string numeroInicial)
        {
            return Task.Run(() =>
            {
                DateTime mes = MesAno(mesAno);
                int registros = Executar("update wslinear_processamento set status = 1 where loja = @loja and caixa = @caixa and num_nfce = @numero" +
                                         " and data between @inicio and @fim",
                    "wslinear_processamento", ("@loja", loja), ("@caixa", caixa), ("@numero", numeroInicial),
                    ("@inicio", mes), ("@fim", mes.AddMonths(1).AddDays(-1)));
                return new RetornoWsProcessos { Message = registros.ToString() };
            });
        }

        public Task<RetornoWsProcessos> ExecutaSql(string sql)
        {
            return Task.Run(() => new RetornoWsProcessos { Message = BaseModel.ExecutaQuery(sql, true, true) ? "OK" : "Erro ao executar a instrução" });
        }

        public Task<List<MonitNFCe>> GetMonitAsync(string caixa, string loja, string mesAno, string numeroInicial, string numeroFinal)
        {
            string tabela = TabelaMes(MesAno(mesAno));
            return Task.Run(() => Consultar("select loja, caixa, serie, num_nfce, cod_mod, chaveNFe from " + tabela +
                                            " where loja = @loja and caixa = @caixa and num_nfce between @inicio and @fim order by num_nfce",
                tabela, ("@loja", loja), ("@caixa", caixa), ("@inicio", numeroInicial), ("@fim", numeroFinal)));
        }

        public Task<List<MonitNFCe>> GetAllMonitInutilizadosAsync(DateTime data, string loja, string caixa)
        {
            string tabela = TabelaMes(data);
            return Task.Run(() => Consultar("select loja, caixa, serie, num_nfce, cod_mod, chaveNFe from " + tabela +
                                            " where loja = @loja and caixa = @caixa and status_arq = 4 order by num_nfce",
                tabela, ("@loja", loja), ("@caixa", caixa)));
        }

        private static Uri Url(string rota)
        {
            ConfigWSLinear config = clsGeralPainel.CarregarConfigWS();
            return new Uri((config?.HostAddress ?? "").TrimEnd('/') + "/" + rota);
        }

        private static string TabelaMes(DateTime data) => NomesTabelaService.TabelaWsArqs(data);

        private static DateTime MesAno(string mesAno) => DateTime.ParseExact("01-" + mesAno, "dd-MM-yy", CultureInfo.InvariantCulture);

        private static int Executar(string sql, string tabela, params (string nome, object valor)[] parametros)
        {
            if (!DBHelper.TabelaExistente(tabela)) return 0;
            using (var conn = (MySqlConnection)DBHelper.ConexaoBD())
            using (var cmd = new MySqlCommand(sql, conn))
            {
                foreach (var p in parametros) cmd.Parameters.AddWithValue(p.nome, p.valor);
                return cmd.ExecuteNonQuery();
            }
        }

        private static List<MonitNFCe> Consultar(string sql, string tabela, params (string nome, object valor)[] parametros)
        {
            var lista = new List<MonitNFCe>();
            if (!DBHelper.TabelaExistente(tabela)) return lista;
            using (var conn = (MySqlConnection)DBHelper.ConexaoBD())
            using (var cmd = new MySqlCommand(sql, conn))
            {
                foreach (var p in parametros) cmd.Parameters.AddWithValue(p.nome, p.valor);
                using (IDataReader dr = cmd.ExecuteReader())
                    while (dr.Read())
                        lista.Add(new MonitNFCe
                        {
                            Filial = Convert.ToInt32(dr["loja"]).ToString("000"),
                            NumCaixa = Convert.ToInt32(dr["caixa"]),
                            SerieHost = Convert.ToInt32(dr["serie"]).ToString("000"),
                            NumInicio = dr["num_nfce"].ToString(),
                            NumFim = dr["num_nfce"].ToString(),
                            ModeloDocFiscal = dr["cod_mod"].ToString(),
                            Chave = dr["chaveNFe"].ToString()
                        });
            }
            return lista;
        }
    }
}
