/*
 * Holds one queued promotion from the promocao_app_sgweb table and sends it to the remote app's
 * promocao-etl endpoint. IntegracoesPendentes loads the rows that are ready. Integrar then deletes
 * the promotion remotely when Operacao is excluir and posts the stored JSON otherwise, and each
 * success is mirrored in the local promocoes_epromo table. Failed calls are recorded through Erro
 * against the queue row's Id. A rejection for a duplicate promotion is first handed to
 * ResponseSGWeb, which tries to settle it by removing the duplicate in the app and reactivating
 * the promotion that es1b shows as active.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net.Http;
using System.Runtime.Serialization;
using System.Text;
using MideZo.Model.SGWeb.Autenticacao;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using EvneNex.DB;

namespace MideZo.Model.SGWeb.AppPromocao
{
    public class Promocao : BaseModel, IEntidadeIntegracao
    {
        /// <summary>
        /// Only excluir is tested; inserir or any other Operacao value leads to an export.
        /// </summary>
        private enum Acao
        {
            inserir = 1, excluir = 2,
        }
        private enum StatusIntegracao
        {
            Sucesso = 2, Falha = 3
        }

        public int Operacao { get; set; }
        public int PromocaoCodigo { get; set; }
        public int PromocaoEmpresa { get; set; }
        public string Json { get; set; }
        public string DataHoraIntegracao { get; set; }
        public string Entidade { get; set; }
        public bool PossuiErro { get; set; }
        public string MensagemErro { get; set; }
        public string DataHoraErro { get; set; }

        public Promocao()
        {
            NomeTabela = "promocao_app_sgweb";
        }

        /// <summary>
        /// Logging is handed to PromocaoLog together with this promotion, and any exception it
        /// throws reaches the caller.
        /// </summary>
        public void RegistrarLogEnvio(HttpResponseMessage response)
        {
            var log = new PromocaoLog();
            try
            {
                log.RegistrarLogEnvio(response, this);
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                if (log != null)
                    log = null;
            }
        }
        public static List<Promocao> IntegracoesPendentes()
        {
            try
            {
                var lista = new List<Promocao>();
                var query = "select id, entidade, promocao_codigo, promocao_empresa, json, operacao, possui_erro, mensagem_erro, data_hora_integracao, data_hora_erro";
                query += " from promocao_app_sgweb";
                // Picks rows with no error, plus rows whose last HTTP code is among the
                // connection-failure codes so that those are retried, but only when released for
                // integration; oldest id first.
                query += $" where (possui_erro = 0 or http_codigo_retorno in ({Http.CODIGOS_FALHA_CONEXAO})) and liberado_para_integracao = 1";
                query += " order by id";

                using (IDbConnection connection = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, connection))
                    {
                        while (reader.Read())
                        {
                            var item = new Promocao();

                            item.Id = reader.GetInt32(reader.GetOrdinal("id"));
                            item.Entidade = reader.GetString(reader.GetOrdinal("entidade"));
                            item.PromocaoCodigo = reader.GetInt32(reader.GetOrdinal("promocao_codigo"));
                            item.PromocaoEmpresa = reader.GetInt32(reader.GetOrdinal("promocao_empresa"));

                            if (!reader.IsDBNull(reader.GetOrdinal("json")))
                                item.Json = reader.GetString(reader.GetOrdinal("json"));

                            item.Operacao = reader.GetInt32(reader.GetOrdinal("operacao"));
                            item.PossuiErro = reader.GetInt32(reader.GetOrdinal("possui_erro")) == 1;

                            if (!reader.IsDBNull(reader.GetOrdinal("mensagem_erro")))
                                item.MensagemErro = reader.GetString(reader.GetOrdinal("mensagem_erro"));

                            // A date in year 1899 is treated as no integration time, and
                            // DataHoraIntegracao stays null.
                            DateTime dtHora = DBHelper.RecuperaCampoReader(reader, "data_hora_integracao");
                            if (dtHora.Year != 1899)
                                item.DataHoraIntegracao = dtHora.ToString();

                            if (!reader.IsDBNull(reader.GetOrdinal("data_hora_erro")))
                                item.DataHoraErro = reader.GetString(reader.GetOrdinal("data_hora_erro"));

                            lista.Add(item);
                        }
                    }
                }

                return lista;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public bool Integrar()
        {
            try
            {
                // Operacao 2 removes remotely; 1 or any other value posts Json.
                if (Operacao == (int)Acao.excluir)
                {
                    return ExcluirSGWeb();
                }
                else
                {
                    return ExportarSGWeb();
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        public void ExcluirDaFila()
        {
            try
            {
                ExecutaQuery($"delete from {NomeTabela} where id = {Id}");
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Never returns false: an unconfigured login raises a MonitorException of type Alerta with
        /// the integration-not-configured error number.
        /// </summary>
        public static bool EpromoConfigurado()
        {
            if (ExisteConfiguracao())
            {
                return true;
            }
            throw new MonitorException("{\"mensagem\": \"Dados para login na integração com o Linear App não configurados.\"}",
                                        MonitorExceptionEnum.Types.Alerta, Util.NumeroErroDadosIntegracaoDesconfigurado);

        }

        public static bool ExisteConfiguracao()
        {
            try
            {
                var tokenBody = new TokenBody();
                tokenBody.CarregarConfig();

                // Both credentials empty means the integration is not set up at all.
                if (string.IsNullOrEmpty(tokenBody.CodigoAcesso) && string.IsNullOrEmpty(tokenBody.SenhaAcesso))
                    return false;

                // CodigoAcesso must have at least 35 characters and SenhaAcesso at most 50,
                // neither containing a space. A 34-character code fails here, and so does an empty
                // code with a password set, since its length counts as 0.
                if ((tokenBody.CodigoAcesso?.Length ?? 0) < 35 || tokenBody.CodigoAcesso.Contains(' ') ||
                    (tokenBody.SenhaAcesso?.Length ?? 0) > 50 || (tokenBody.SenhaAcesso?.Contains(' ') ?? false))
                    return false;

                // With valid credentials, the UsaEpromo flag from the loaded configuration
                // decides.
                return tokenBody.UsaEpromo;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void RegistrarComoPromocaoEpromo()
        {
            try
            {
                // REPLACE INTO replaces a row that conflicts on a unique key instead of failing
                // the insert.
                ExecutaQuery($"replace into promocoes_epromo (es1b_id) values ({PromocaoCodigo})");
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void RemoverPromocaoEpromo()
        {
            try
            {
                ExecutaQuery($"delete from promocoes_epromo where es1b_id = {PromocaoCodigo}");
            }
            catch (Exception)
            {
                throw;
            }
        }

        private bool ExportarSGWeb()
        {
            try
            {
                // Posts the queued JSON as is; the result decides between marking the promotion
                // locally and recording an error.
                var response = Http.Post($"{Http.BaseUrl}/app/promocao-etl", Json, true, this);

                if (response.IsSuccessStatusCode)
                {
                    RegistrarComoPromocaoEpromo();
                    return true;
                }
                else
                {
                    // Only a rejection that lists both a duplicated promotion number and a
                    // duplicated product code goes through the duplicate handling; every other
                    // failure is recorded as an error.
                    var respJson = DeserializeJSon<ResponseSGWeb>(response.Content.ReadAsStringAsync().Result);
                    if (respJson.NumeroDuplicado != null && respJson.NumeroDuplicado.Count > 0 &&
                        respJson.CodigoProdutoDuplicado != null && respJson.CodigoProdutoDuplicado.Count > 0)
                    {
                        if (respJson.TrataFalhaEnvioPromocaoDuplicada(this))
                        {
                            // A settled duplicate counts as success without recording this
                            // promotion in promocoes_epromo.
                            return true;
                        }
                        else
                        {
                            new Erro(NomeTabela).Registrar(Id, response);
                            return false;
                        }
                    }
                    else
                    {
                        new Erro(NomeTabela).Registrar(Id, response);
                        return false;
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        private bool ExcluirSGWeb()
        {
            try
            {
                HttpResponseMessage response = Http.Delete($"{Http.BaseUrl}/app/promocao-etl/{PromocaoCodigo}", this);

                if (response.IsSuccessStatusCode)
                {
                    RemoverPromocaoEpromo();
                    return true;
                }
                else
                {
                    // 404 means the app no longer has the promotion, so it is removed locally and
                    // treated as success, like a 2xx answer.
                    if (response.StatusCode == System.Net.HttpStatusCode.NotFound)
                    {
                        RemoverPromocaoEpromo();
                        return true;
                    }
                    else
                    {
                        new Erro(NomeTabela).Registrar(Id, response);
                        return false;
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }


        /// <summary>
        /// Maps the app's JSON error body; only the duplicate-number and duplicate-product lists
        /// are used here.
        /// </summary>
        [DataContract]
        private class ResponseSGWeb
        {
            [DataMember(Name = "numero", IsRequired = false)]
            public IList<string> Numero { get; set; }
            [DataMember(Name = "numeroDuplicado", IsRequired = false)]
            public IList<int> NumeroDuplicado { get; set; }
            [DataMember(Name = "codigoProdutoDuplicado", IsRequired = false)]
            public IList<int> CodigoProdutoDuplicado { get; set; }
            [DataMember(Name = "base", IsRequired = false)]
            public IList<string> Base { get; set; }

            /// <summary>
            /// Looks only at the first entry of each list. With no active promotion for the
            /// product, the duplicate is simply deleted in the app. If the active one is the
            /// duplicate itself, nothing is done and true is returned. Otherwise, for duplicate 10
            /// and active 12, promotion 10 is deleted in the app and, only if that works, 12 is
            /// reactivated.
            /// </summary>
            public bool TrataFalhaEnvioPromocaoDuplicada(Promocao promocao)
            {
                try
                {
                    int? codigoPromoDuplicada = NumeroDuplicado[0]; //codigo promocao que estava dando erro de duplicidade
                    int? codigoPromoAtiva = RecuperaCodigoPromocaoAtiva(CodigoProdutoDuplicado[0], promocao.PromocaoEmpresa); //codigo promocao epromo que está ativa para o produto que está com promoção duplicada no APP
                    if (codigoPromoAtiva != null)
                    {
                        if (codigoPromoAtiva != codigoPromoDuplicada)
                        {
                            var deslocou = DesativarPromocaoApp(codigoPromoDuplicada.Value);
                            if (deslocou)
                            {
                                return AtivarPromocaoApp((int)codigoPromoAtiva, promocao.PromocaoEmpresa);
                            }
                            return false;
                        }
                        return true;
                    }
                    return DesativarPromocaoApp(codigoPromoDuplicada.Value);
                }
                catch (Exception)
                {
                    throw;
                }
            }

            private bool DesativarPromocaoApp(int codigoPromocao)
            {
                try
                {
                    // A bare instance holding just the code is enough, since ExcluirSGWeb uses
                    // only PromocaoCodigo in the URL and for the local removal.
                    var promocao = new Promocao();
                    promocao.PromocaoCodigo = codigoPromocao;
                    return promocao.ExcluirSGWeb();
                }
                catch (Exception)
                {
                    throw;
                }
            }

            private bool AtivarPromocaoApp(int codigoPromocao, int codigoEmpresa)
            {
                try
                {
                    // Calls proc_promocao_app_linear with the promotion, the company and a final
                    // 1; a failure is logged with the method name and rethrown, so true means the
                    // call completed.
                    DBHelper.ExecutaInstrucaoSQL($"call proc_promocao_app_linear({codigoPromocao}, {codigoEmpresa}, 1)");
                }
                catch (Exception exc)
                {
                    DBHelper.TrataErroLog(exc, System.Reflection.MethodBase.GetCurrentMethod());
                    throw;
                }

                return true;
            }

            private int? RecuperaCodigoPromocaoAtiva(int codigoProduto, int codigoEmpresa)
            {
                try
                {
                    // Looks for an active row for the product and company whose end date is today
                    // or later, and returns the first es1_num the reader gives, or null when none
                    // matches.
                    var query = $"select es1_num from es1b where es1_cod = {codigoProduto} and es1_empresa = {codigoEmpresa} and es1b_ativo = 1 and es1_dtfim>=curdate()";

                    using (IDbConnection connection = DBHelper.ConexaoBD())
                    {
                        using (IDataReader reader = DBHelper.RecuperaReader(query, connection))
                        {
                            if (reader.Read())
                            {
                                return reader.GetInt32(reader.GetOrdinal("es1_num"));
                            }
                            return null;
                        }
                    }
                }
                catch (Exception)
                {
                    throw;
                }
            }
        }
    }
}
