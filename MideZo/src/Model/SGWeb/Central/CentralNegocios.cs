/*
 * Sends a business central and its associates and items, queued in the centralnegocios_sgweb
 * table, to the SGWeb central-etl HTTP endpoints, then clears the queue and flags the local rows
 * as integrated. The caller loads Associados and Itens with CarregarAssociados and CarregarItens
 * before calling Integrar. Integrar posts the central first and then each child, and any failed or
 * skipped child clears the central's MarcadoParaExclusao flag so the central's queue row stays for
 * a later pass. A deletion (operation 4) is one HTTP DELETE followed by a purge of that central's
 * queue rows up to the current one. CentralNegociosCondicaoPagamento separately reads a product's
 * price band for a given quantity.
 */
using MideZo.Model.SGWeb.Autenticacao;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using EvneNex.DB;
using static MideZo.Model.SGWeb.Cotacao.Cotacao;

namespace MideZo.Model.SGWeb.Central
{
    /// <summary>
    /// Because the class carries DataContract, Newtonsoft.Json writes only the DataMember
    /// properties under their given names, so Associados, Itens and MarcadoParaExclusao stay out of
    /// the body that ExportarSGWeb posts.
    /// </summary>
    [DataContract]
    public class CentralNegocios : BaseModel
    {
        /// <summary>
        /// Queue table name given to Erro, so failures are recorded against queue rows.
        /// </summary>
        private const string NOME_TABELA = "centralnegocios_sgweb";

        [DataMember(Name = "cnpjEmpresa")]
        public string CnpjEmpresa { get; set; }

        [DataMember(Name = "cnpjFornecedor")]
        public string CnpjFornecedor { get; set; }

        [DataMember(Name = "numeroAcao")]
        public int NumeroAcao { get; set; }

        [DataMember(Name = "nomeAcao")]
        public string NomeAcao { get; set; }

        [DataMember(Name = "numero")]
        public int Numero { get; set; }

        [DataMember(Name = "dataInicial")]
        public string DataInicial { get; set; }

        [DataMember(Name = "dataFinal")]
        public string DataFinal { get; set; }

        [DataMember(Name = "valorMinimoPedido")]
        public decimal ValorMinimoPedido { get; set; }

        [DataMember(Name = "valorMaximoPedido")]
        public decimal ValorMaximoPedido { get; set; }

        [DataMember(Name = "quantidadeMinimaPedido")]
        public decimal QuantidadeMinimaPedido { get; set; }

        [DataMember(Name = "quantidadeMaximaPedido")]
        public decimal QuantidadeMaximaPedido { get; set; }

        [DataMember(Name = "observacoes")]
        public string Observacoes { get; set; }

        [DataMember(Name = "tipoAcao")]
        public byte TipoAcao { get; set; }

        [DataMember(Name = "status")]
        public byte Status { get; set; }

        [DataMember(Name = "quantidadeClientes")]
        public int QuantidadeClientes { get; set; }

        [DataMember(Name = "quantidadeItens")]
        public int QuantidadeItens { get; set; }

        [DataMember(Name = "codigoCondicaoPagamentoPrincipal")]
        public string CodigoCondicaoPagamentoPrincipal { get; set; }

        /// <summary>
        /// The JSON name differs from the property name, and IsRequired = false lets the member be
        /// absent when the contract is read.
        /// </summary>
        [DataMember(Name = "ocultarPrecos",IsRequired = false)]
        public bool OcultaValores { get; set; }

        [DataMember(Name = "ocultarRetirada")]
        public bool OcultarRetirada { get; set; }

        [DataMember(Name = "ocultarCondicaoPagamento")]
        public bool OcultarCondicaoPagamento { get; set; }

        /// <summary>
        /// Nullable, so an unset value is written to the JSON as null rather than 0.
        /// </summary>
        [DataMember(Name = "tipoPesoExibicao")]
        public int? TipoPesoExibicao { get; set; }

        [IgnoreDataMember]
        public List<CentralNegociosAssociado> Associados { get; set; }

        [IgnoreDataMember]
        public List<CentralNegociosItem> Itens { get; set; }

        /// <summary>
        /// A successful central POST or DELETE sets this, and any child that fails or is skipped
        /// clears it. Integrar removes the central from the queue only while it is still true.
        /// </summary>
        [IgnoreDataMember]
        bool MarcadoParaExclusao { get; set; }

        public CentralNegocios()
        {

        }

        /// <summary>
        /// Returns false when both the access code and the password are empty, when the code is
        /// shorter than 35 characters or contains a space, or when the password is longer than 50
        /// characters or contains a space. Otherwise the UsaCentraNegocios setting decides. For
        /// example, a 40-character code and a 10-character password, both without spaces, pass the
        /// checks, and the result is that setting.
        /// </summary>
        public static bool ExisteConfiguracao()
        {
            try
            {
                TokenBody config = new TokenBody();
                config.CarregarConfig();

                if (string.IsNullOrEmpty(config.CodigoAcesso) && string.IsNullOrEmpty(config.SenhaAcesso))
                {
                    return false;
                }

                if (config.CodigoAcesso.Length < 35 || config.CodigoAcesso.Contains(' ') ||
                    config.SenhaAcesso.Length > 50 || config.SenhaAcesso.Contains(' '))
                {
                    return false;
                }

                return config.UsaCentraNegocios;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Rebuilds Associados from this central's queue rows whose entidade is 'associado', in id
        /// order so they are sent in queue order. In each row's JSON, carriage returns and line
        /// feeds become spaces and the text is trimmed before deserializing. The row's columns then
        /// set the queue bookkeeping fields on the deserialized object.
        /// </summary>
        public void CarregarAssociados(FilaSGWeb central)
        {
            try
            {
                Associados = new List<CentralNegociosAssociado>();
                var instrucaoSql = "select id, trim(replace(replace(replace(json,':null',':null'), char(13), ' '), char(10), ' ')) as json, operacao, central_negocios_codigo, possui_erro, http_codigo_retorno";
                instrucaoSql += " from centralnegocios_sgweb";
                instrucaoSql += $" where central_negocios_codigo = {central.CentralCodigo} and entidade = 'associado'";
                instrucaoSql += "  order by id";
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(instrucaoSql, conexao))
                    {
                        while (reader.Read())
                        {
                            var associado = DeserializeJSon<CentralNegociosAssociado>(reader.GetString(reader.GetOrdinal("json")));
                            associado.Id = reader.GetInt32(reader.GetOrdinal("id"));
                            // An operacao of 4 in the queue row makes Integrar call the remote
                            // excluir endpoint for this associate instead of incluir.
                            associado.MarcadoParaExclusao = reader.GetInt32(reader.GetOrdinal("operacao")) == 4;
                            associado.CodigoCentral = reader.GetInt32(reader.GetOrdinal("central_negocios_codigo"));
                            associado.PossuiErro = reader.GetInt32(reader.GetOrdinal("possui_erro")) == 1;
                            associado.HttpCodigoRetorno = reader.GetInt32(reader.GetOrdinal("http_codigo_retorno"));
                            // The cleaned JSON is kept because the associate posts it unchanged
                            // and Integrar derives the client code from it.
                            associado.Json = reader.GetString(reader.GetOrdinal("json"));

                            Associados.Add(associado);
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Runs the same query as CarregarAssociados, but for entidade 'item', and fills Itens.
        /// Unlike the associates, the raw JSON is not stored on each item.
        /// </summary>
        public void CarregarItens(FilaSGWeb central)
        {
            try
            {
                this.Itens = new List<CentralNegociosItem>();
                var instrucaoSql = "select id, trim(replace(replace(replace(json,':null',':null'), char(13), ' '), char(10), ' ')) as json, operacao, central_negocios_codigo, possui_erro, http_codigo_retorno";
                instrucaoSql += " from centralnegocios_sgweb";
                instrucaoSql += $" where central_negocios_codigo = {central.CentralCodigo} and entidade = 'item'";
                instrucaoSql += "  order by id";
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(instrucaoSql, conexao))
                    {
                        while (reader.Read())
                        {
                            var item = DeserializeJSon<CentralNegociosItem>(reader.GetString(reader.GetOrdinal("json")));

                            item.MarcadoParaExclusao = reader.GetInt32(reader.GetOrdinal("operacao")) == 4;
                            item.Id = reader.GetInt32(reader.GetOrdinal("id"));
                            item.CodigoCentral = reader.GetInt32(reader.GetOrdinal("central_negocios_codigo"));
                            item.PossuiErro = reader.GetInt32(reader.GetOrdinal("possui_erro")) == 1;
                            item.HttpCodigoRetorno = reader.GetInt32(reader.GetOrdinal("http_codigo_retorno"));

                            this.Itens.Add(item);
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Carries out the queued operation for this central. Operations 1 and 2 both export, 4
        /// deletes, and any other value does nothing. Associados and Itens must already be loaded,
        /// since the export branch iterates both lists.
        /// </summary>
        public void Integrar(FilaSGWeb central)
        {
            try
            {

                switch (central.Operacao)
                {
                    case 1:
                    case 2:
                        // When the central's POST fails, its error is already recorded and no
                        // child is sent, so every queue row stays for a later pass.
                        if (!ExportarSGWeb(central))
                        {
                            break;
                        }

                        foreach (var associado in Associados)
                        {
                            // && binds tighter than ||, so a child is sent when it has no error,
                            // or when its stored HTTP code is in the comma-separated
                            // CODIGOS_FALHA_CONEXAO list. A child that failed with any other code
                            // is skipped.
                            if (associado.PossuiErro &&
                            Http.CODIGOS_FALHA_CONEXAO.Split(',').Contains(associado.HttpCodigoRetorno.ToString()) ||
                            !associado.PossuiErro)
                            {
                                if (associado.Integrar())
                                {
                                    // Quotes and square brackets are stripped from the associate's
                                    // Json before it goes to Cliente.RecuperaCodigoPeloCNPJ; a
                                    // Json of ["X"] becomes X. The local association is then
                                    // marked integrated and its queue row deleted.
                                    associado.AtualizarCentralSG(central.CentralCodigo, Cliente.RecuperaCodigoPeloCNPJ(associado.Json.Replace("\"", "").Replace("[","").Replace("]","")));
                                    associado.ExcluirDaFilaDeIntegracao();
                                }
                                else
                                {
                                    // A failed child keeps the central in the queue so the two are
                                    // retried together.
                                    MarcadoParaExclusao = false;
                                }
                            }
                            else
                            {
                                // A skipped child likewise keeps the central queued.
                                MarcadoParaExclusao = false;
                            }
                        }

                        foreach (var item in Itens)
                        {
                            if (item.PossuiErro && 
                                Http.CODIGOS_FALHA_CONEXAO.Split(',').Contains(item.HttpCodigoRetorno.ToString()) ||
                                !item.PossuiErro)
                            {
                                if (item.Integrar())
                                {
                                    // Items are marked integrated by their own CodigoInterno, with
                                    // no lookup.
                                    item.AtualizarCentralSG(central.CentralCodigo, item.CodigoInterno);
                                    item.ExcluirDaFilaDeIntegracao();
                                }
                                else
                                {
                                    MarcadoParaExclusao = false;
                                }
                            }
                            else
                            {
                                MarcadoParaExclusao = false;
                            }
                        }

                        // The central's queue row is removed, and the central flagged with
                        // integrada = 3, only when the central and every child succeeded.
                        if (MarcadoParaExclusao)
                        {
                            ExcluirDaFilaDeIntegracao(central);
                            AtualizarCentralSG(central.CentralCodigo);
                        }
                        break;
                    case 4:
                        // A successful DELETE sets the flag and then purges every queue row of
                        // this central with an id up to the current one, including pending child
                        // rows. On failure the error is recorded and the rows stay.
                        ExcluirSGWeb(central);
                        if (MarcadoParaExclusao)
                        {
                            ExcluirCentralCompletaDaFilaDeIntegracao(central);
                        } break;
                }

            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Sends a status change for the central: operation 5 sends status 2 and any other
        /// operation sends status 3. Success removes the queue row, and failure records the
        /// response against it instead.
        /// </summary>
        public void AtualizarStatusDigitacaoWeb(FilaSGWeb central)
        {
            try
            {
                var httpResponseMessage = Http.Put($"{Http.BaseUrl}/terceiros/central-etl/{central.CentralCodigo}/status/{(central.Operacao == 5 ? 2 : 3)}");
                if (httpResponseMessage.IsSuccessStatusCode)
                {
                    ExcluirDaFilaDeIntegracao(central);
                }
                else
                {
                    new Erro(NOME_TABELA).Registrar(central.Id, httpResponseMessage);
                }

            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Deletes only the queue row of the operation being processed, leaving its child rows.
        /// </summary>
        private void ExcluirDaFilaDeIntegracao(FilaSGWeb central)
        {
            try
            {

                var instrucaoSql = $"delete from centralnegocios_sgweb where id = {central.Id}";

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    DBHelper.ExecutaInstrucaoSQL(instrucaoSql, conexao);
                }

            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// The id &lt;= current id condition keeps any rows of the same central that were queued
        /// after this deletion.
        /// </summary>
        private void ExcluirCentralCompletaDaFilaDeIntegracao(FilaSGWeb central)
        {
            try
            {

                var instrucaoSql = $"delete from centralnegocios_sgweb where id <= {central.Id} and central_negocios_codigo = {central.CentralCodigo}";

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    DBHelper.ExecutaInstrucaoSQL(instrucaoSql, conexao);
                }

            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Flags the local central record as integrated with integrada = 3.
        /// </summary>
        private void AtualizarCentralSG(int codigoCentral)
        {
            try
            {

                string instrucaoSql = $"update centralnegocios set integrada = 3 where cen_codigo = {codigoCentral}";

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    DBHelper.ExecutaInstrucaoSQL(instrucaoSql, conexao);
                }

            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Success sets MarcadoParaExclusao so that Integrar can clear the queue afterwards.
        /// Failure records the response against the queue row and returns false.
        /// </summary>
        private bool ExportarSGWeb(FilaSGWeb central)
        {
            try
            {
                var httpResponseMessage = Http.Post($"{Http.BaseUrl}/terceiros/central-etl/", JsonConvert.SerializeObject(this), true);
                if (httpResponseMessage.IsSuccessStatusCode)
                {
                    MarcadoParaExclusao = true;
                    return true;
                }

                new Erro(NOME_TABELA).Registrar(central.Id, httpResponseMessage);
                return false;
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void ExcluirSGWeb(FilaSGWeb central)
        {
            try
            {
                var httpResponseMessage = Http.Delete($"{Http.BaseUrl}/terceiros/central-etl/{central.CentralCodigo}");
                if (httpResponseMessage.IsSuccessStatusCode)
                {
                    MarcadoParaExclusao = true;
                }
                else
                {
                    new Erro(NOME_TABELA).Registrar(central.Id, httpResponseMessage);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
    }

    /// <summary>
    /// One associate of a central. The members shown are all kept out of serialization, and the
    /// associate is posted as the Json text read from its queue row.
    /// </summary>
    [DataContract]
    public class CentralNegociosAssociado : BaseModel
    {
        private const string NOME_TABELA = "centralnegocios_sgweb";

        [IgnoreDataMember]
        public string Json { get; set; }

        [IgnoreDataMember]
        public bool MarcadoParaExclusao { get; set; }

        [IgnoreDataMember]
        public int CodigoCentral { get; set; }

        [IgnoreDataMember]
        public bool PossuiErro { get; set; }

        [IgnoreDataMember]
        public int HttpCodigoRetorno { get; set; }

        public CentralNegociosAssociado()
        {
            // Sets the inherited NomeTabela to the local association table.
            NomeTabela = "centralnegocios_clienteacao";
        }

        /// <summary>
        /// Calls excluir when CarregarAssociados flagged the row with operacao 4, and incluir
        /// otherwise. Either call returns true only on a success status.
        /// </summary>
        public bool Integrar()
        {
            try
            {
                if (MarcadoParaExclusao)
                {
                    return ExcluirSGWeb();
                }

                return ExportarSGWeb();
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
                // Both endpoints take the same Json body; only the path suffix differs.
                var httpResponseMessage = Http.Post($"{Http.BaseUrl}/terceiros/central-etl/{CodigoCentral}/clientes/incluir", Json, true);
                if (httpResponseMessage.IsSuccessStatusCode)
                {
                    return true;
                }

                // The error is recorded against this associate's queue row id.
                new Erro(NOME_TABELA).Registrar(Id, httpResponseMessage);
                return false;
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
                var httpResponseMessage = Http.Post($"{Http.BaseUrl}/terceiros/central-etl/{CodigoCentral}/clientes/excluir", Json, true);
                if (httpResponseMessage.IsSuccessStatusCode)
                {
                    return true;
                }

                new Erro(NOME_TABELA).Registrar(Id, httpResponseMessage);

                return false;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Marks one associate of one central as integrated in the local association table. Errors
        /// go to TrataErroLog before being rethrown.
        /// </summary>
        public void AtualizarCentralSG(int centralCodigo, int codigoAssociado)
        {
            try
            {
                var instrucaoSql = $"update centralnegocios_clienteacao";
                instrucaoSql += " set integrada = 3";
                instrucaoSql += $" where cen_codigo = {centralCodigo} and cg1_cod = {codigoAssociado}";
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    DBHelper.ExecutaInstrucaoSQL(instrucaoSql, conexao);
                }

            }
            catch (Exception werro)
            {
                DBHelper.TrataErroLog(werro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Removes only this associate's queue row.
        /// </summary>
        public void ExcluirDaFilaDeIntegracao()
        {
            try
            {

                var instrucaoSql = $"delete from centralnegocios_sgweb where id = {Id}";

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    DBHelper.ExecutaInstrucaoSQL(instrucaoSql, conexao);
                }

            }
            catch (Exception werro)
            {
                DBHelper.TrataErroLog(werro, MethodInfo.GetCurrentMethod());
                throw;
            }
        }
    }

    /// <summary>
    /// Price band of a product inside a central, filled from centralnegocios_itens_pgto by
    /// Carregar.
    /// </summary>
    [DataContract]
    public class CentralNegociosCondicaoPagamento : BaseModel
    {
        private const string NOME_TABELA = "centralnegocios_sgweb";

        [DataMember(Name = "codigo")]
        public int Codigo { get; set; }

        [DataMember(Name = "descricao")]
        public string Descricao { get; set; }

        [DataMember(Name = "quantidadeMinima")]
        public decimal QuantidadeMinima { get; set; }

        [DataMember(Name = "quantidadeMaxima")]
        public decimal QuantidadeMaxima { get; set; }

        [DataMember(Name = "precoCompra")]
        public decimal PrecoCompra { get; set; }

        [DataMember(Name = "precoEmbalagem")]
        public decimal PrecoEmbalagem { get; set; }

        [DataMember(Name = "precoNegociado")]
        public decimal PrecoNegociado { get; set; }
        /// <summary>
        /// Kept out of the JSON and filled from fn4_cod.
        /// </summary>
        [IgnoreDataMember]
        public int CondicaoPagamentoCodigo { get; set; }

        public CentralNegociosCondicaoPagamento()
        {

        }

        /// <summary>
        /// Fills this object from the first price band of the product in the central whose quantity
        /// range contains quantidade, or from a band whose limits are both 0, which matches any
        /// quantity. If no row matches, the properties keep their previous values.
        /// </summary>
        public void Carregar(int codigoCentral, int codigoInternoProduto, decimal? quantidade)
        {
            try
            {
                // The quantity text has its dots removed and its comma turned into a dot, so
                // 1.234,50 becomes 1234.50 in the SQL literal.
                var instrucaoSql = $"select * from centralnegocios_itens_pgto where es1_cod = {codigoInternoProduto} and (({quantidade.ToString().Replace(".","").Replace(",",".")} between cen_qtdmin and cen_qtdmax) or (cen_qtdmin = 0 and cen_qtdmax = 0)) and cen_codigo = {codigoCentral} limit 1";

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(instrucaoSql, conexao))
                    {
                        // With limit 1 the loop reads at most one row, and Descricao is always set
                        // to empty text.
                        while (reader.Read())
                        {
                            this.Codigo = reader.GetInt32(reader.GetOrdinal("cen_item"));
                            this.Descricao = "";
                            this.QuantidadeMinima = reader.GetDecimal(reader.GetOrdinal("cen_qtdmin"));
                            this.QuantidadeMaxima = reader.GetDecimal(reader.GetOrdinal("cen_qtdmax"));
                            this.PrecoCompra = reader.GetDecimal(reader.GetOrdinal("cen_pr_unit"));
                            this.PrecoEmbalagem = reader.GetDecimal(reader.GetOrdinal("cen_pr_emb"));
                            this.PrecoNegociado = reader.GetDecimal(reader.GetOrdinal("cen_prnegociado"));
                            this.CondicaoPagamentoCodigo = reader.GetInt32(reader.GetOrdinal("fn4_cod"));
                        }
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
