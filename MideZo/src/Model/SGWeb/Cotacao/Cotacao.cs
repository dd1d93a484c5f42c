/*
 * Takes one queued quotation from the cotacao_sgweb table, sends it to the remote API, then clears
 * what was sent from the queue and marks the local rows. A caller loads the suppliers, the items
 * to send and the items to delete with the three Carregar methods, then calls Integrar. Integrar
 * posts the quotation header first, and only then sends suppliers, items in batches of 20, and
 * item deletions. The private MarcadoParaExclusao flag is shared across these steps. A successful
 * header post or remote delete sets it, and any failed or skipped supplier, item or batch clears
 * it, so the queue row is removed only when everything went through.
 */
using MideZo.Model.SGWeb.Autenticacao;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using Renci.SshNet;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net.Http;
using System.Runtime.Serialization;
using System.Text;
using EvneNex;
using EvneNex.DB;

namespace MideZo.Model.SGWeb.Cotacao
{
    /// <summary>
    /// Newtonsoft treats DataContract as opt-in, so only DataMember properties go into the JSON
    /// body built in ExportarSGWeb, each under the key given by its Name.
    /// </summary>
    [DataContract]
    public class Cotacao : BaseModel
    {
        /// <summary>
        /// Queue table name passed to Erro when a remote call fails; the SQL below writes the same
        /// table name inline.
        /// </summary>
        private const string NOME_TABELA = "cotacao_sgweb";

        [DataMember(Name = "numero")]
        public int Numero { get; set; }

        [DataMember(Name = "dataInicial")]
        public string DataInicial { get; set; }

        [DataMember(Name = "dataFinal")]
        public string DataFinal { get; set; }

        [DataMember(Name = "observacoes")]
        public string Observacoes { get; set; }

        [DataMember(Name = "quantidadeFornecedores")]
        public int QuantidadeFornecedores { get; set; }

        [DataMember(Name = "quantidadeProdutos")]
        public int QuantidadeProdutos { get; set; }

        /// <summary>
        /// Filled by CarregarFornecedores and walked by Integrar; kept out of the header JSON.
        /// </summary>
        [IgnoreDataMember]
        public List<CotacaoFornecedor> Fornecedores { get; set; }

        /// <summary>
        /// Items with operacao 1, each tagged with a batch Index by CarregarItens; IntegraItem
        /// sends them batch by batch.
        /// </summary>
        [IgnoreDataMember]
        public List<CotacaoItem> Itens { get; set; }

        /// <summary>
        /// Items with operacao 4, batched the same way and sent as deletions by
        /// IntegraItemExclusao.
        /// </summary>
        [IgnoreDataMember]
        public List<CotacaoItem> ItensExcluir { get; set; }

        /// <summary>
        /// Starts false and is set true only by a successful ExportarSGWeb or ExcluirSGWeb. Any
        /// supplier or item that is not sent clears it, and it decides whether Integrar removes the
        /// quotation from the queue.
        /// </summary>
        [IgnoreDataMember]
        private bool MarcadoParaExclusao { get; set; }

        public Cotacao()
        { }

        /// <summary>
        /// Reads the stored access settings and returns false when both code and password are
        /// empty, when the code is shorter than 35 characters, when the password is longer than 50,
        /// or when either contains a space. Otherwise the result is the UsaCotacaoWeb setting. Any
        /// exception is logged and rethrown.
        /// </summary>
        public static bool ExisteConfiguracao()
        {
            try
            {
                TokenBody body = new TokenBody();

                body.CarregarConfig();

                if (string.IsNullOrEmpty(body.CodigoAcesso) && string.IsNullOrEmpty(body.SenhaAcesso))
                    return false;

                if (body.CodigoAcesso.Length < 35 || body.CodigoAcesso.Contains(' ') || body.SenhaAcesso.Length > 50 || body.SenhaAcesso.Contains(' '))
                    return false;

                return body.UsaCotacaoWeb;
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Replaces Fornecedores with every supplier row queued for this quotation and company,
        /// whatever its operation, in id order. The json column gives the supplier data, and the
        /// other columns set the queue id, the error state and the exclusion flag. Rows with an
        /// empty json are left out by the query.
        /// </summary>
        public void CarregarFornecedores(FilaSGWeb cotacao)
        {
            try
            {
                this.Fornecedores = new List<CotacaoFornecedor>();

                string query = @"select id, json, operacao, cotacao_codigo, cotacao_empresa, possui_erro, http_codigo_retorno";

                query += " from cotacao_sgweb";

                query += $" where cotacao_codigo = {cotacao.CotacaoCodigo} and cotacao_empresa = {cotacao.CotacaoEmpresa} and entidade = 'fornecedor' and json <> ''";

                query += "  order by id";

                using (IDbConnection conn = DBHelper.ConexaoBD())
                {
                    using (IDataReader dr = DBHelper.RecuperaReader(query, conn))
                    {
                        while (dr.Read())
                        {
                            CotacaoFornecedor fornecedor = DeserializeJSon<CotacaoFornecedor>(dr.GetString(dr.GetOrdinal("json")));

                            fornecedor.Id = dr.GetInt32(dr.GetOrdinal("id"));
                            // Operation 4 rows are later sent as a removal by
                            // CotacaoFornecedor.Integrar instead of an insert.
                            fornecedor.MarcadoParaExclusao = dr.GetInt32(dr.GetOrdinal("operacao")) == 4;
                            fornecedor.CodigoCotacao = dr.GetInt32(dr.GetOrdinal("cotacao_codigo"));
                            fornecedor.CodigoEmpresa = dr.GetInt32(dr.GetOrdinal("cotacao_empresa"));
                            fornecedor.PossuiErro = dr.GetInt32(dr.GetOrdinal("possui_erro")) == 1;
                            fornecedor.HttpCodigoRetorno = dr.GetInt32(dr.GetOrdinal("http_codigo_retorno"));

                            Fornecedores.Add(fornecedor);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Replaces Itens with the operacao 1 item rows of this quotation in id order and numbers
        /// them into batches of 20 for IntegraItem.
        /// </summary>
        public void CarregarItens(FilaSGWeb cotacao)
        {
            try
            {
                this.Itens = new List<CotacaoItem>();

                string query = @"select id, json, operacao, cotacao_codigo, cotacao_empresa, possui_erro, http_codigo_retorno";

                query += " from cotacao_sgweb";

                query += $" where cotacao_codigo = {cotacao.CotacaoCodigo} and cotacao_empresa = {cotacao.CotacaoEmpresa} and entidade = 'item' and operacao = 1 and json <> ''";

                query += "  order by id";

                using (IDbConnection conn = DBHelper.ConexaoBD())
                {
                    using (IDataReader dr = DBHelper.RecuperaReader(query, conn))
                    {
                        // count is the position inside the current batch (1 to 20) and index is
                        // the batch number.
                        int count = 1;
                        int index = 0;

                        while (dr.Read())
                        {
                            CotacaoItem item = DeserializeJSon<CotacaoItem>(dr.GetString(dr.GetOrdinal("json")));

                            // The query keeps only operacao 1, so this is always false here.
                            item.MarcadoParaExclusao = dr.GetInt32(dr.GetOrdinal("operacao")) == 4;
                            item.Id = dr.GetInt32(dr.GetOrdinal("id"));
                            item.CodigoCotacao = dr.GetInt32(dr.GetOrdinal("cotacao_codigo"));
                            item.CodigoEmpresa = dr.GetInt32(dr.GetOrdinal("cotacao_empresa"));
                            item.PossuiErro = dr.GetInt32(dr.GetOrdinal("possui_erro")) == 1;
                            item.HttpCodigoRetorno = dr.GetInt32(dr.GetOrdinal("http_codigo_retorno"));

                            // Rows without an error, or whose stored HTTP code is in the
                            // comma-separated CODIGOS_FALHA_CONEXAO list, are retried. Any other
                            // failed row gets Index -1, is never sent and does not use a batch
                            // slot.
                            if ((item.PossuiErro && Http.CODIGOS_FALHA_CONEXAO.Split(',').Contains(item.HttpCodigoRetorno.ToString())) || !item.PossuiErro)
                            {
                                item.Index = index;

                                // After the 20th item the next batch starts: with 45 sendable
                                // items, index 0 and index 1 hold 20 each and index 2 holds 5.
                                if (20.Equals(count))
                                {
                                    index++;
                                    count = 1;
                                }
                                else
                                    count++;
                            }
                            else
                                item.Index = -1;

                            this.Itens.Add(item);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Same loading and batching as CarregarItens, but for operacao 4 item rows, filling
        /// ItensExcluir; unlike the other two loaders, this query has no empty-json condition.
        /// </summary>
        public void CarregarItensExcluir(FilaSGWeb cotacao)
        {
            try
            {
                this.ItensExcluir = new List<CotacaoItem>();

                string query = @"select id, json, operacao, cotacao_codigo, cotacao_empresa, possui_erro, http_codigo_retorno";

                query += " from cotacao_sgweb";

                query += $" where cotacao_codigo = {cotacao.CotacaoCodigo} and cotacao_empresa = {cotacao.CotacaoEmpresa} and entidade = 'item' and operacao = 4";

                query += "  order by id";

                using (IDbConnection conn = DBHelper.ConexaoBD())
                {
                    using (IDataReader dr = DBHelper.RecuperaReader(query, conn))
                    {
                        int count = 1;
                        int index = 0;

                        while (dr.Read())
                        {
                            CotacaoItem item = DeserializeJSon<CotacaoItem>(dr.GetString(dr.GetOrdinal("json")));

                            // Always true here, since the query keeps only operacao 4.
                            item.MarcadoParaExclusao = dr.GetInt32(dr.GetOrdinal("operacao")) == 4;
                            item.Id = dr.GetInt32(dr.GetOrdinal("id"));
                            item.CodigoCotacao = dr.GetInt32(dr.GetOrdinal("cotacao_codigo"));
                            item.CodigoEmpresa = dr.GetInt32(dr.GetOrdinal("cotacao_empresa"));
                            item.PossuiErro = dr.GetInt32(dr.GetOrdinal("possui_erro")) == 1;
                            item.HttpCodigoRetorno = dr.GetInt32(dr.GetOrdinal("http_codigo_retorno"));

                            // Same retry rule and 20-per-batch numbering as in CarregarItens.
                            if ((item.PossuiErro && Http.CODIGOS_FALHA_CONEXAO.Split(',').Contains(item.HttpCodigoRetorno.ToString())) || !item.PossuiErro)
                            {
                                item.Index = index;
                                
                                if (20.Equals(count))
                                {
                                    index++;
                                    count = 1;
                                }
                                else
                                    count++;
                            }
                            else
                                item.Index = -1;

                            this.ItensExcluir.Add(item);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Sends Itens one batch (one Index value) at a time, with a single connection shared by
        /// all the local updates.
        /// </summary>
        private void IntegraItem(FilaSGWeb cotacao)
        {
            try
            {
                // As for suppliers, an item that is not sent keeps the quotation queued.
                if (this.Itens.Any(p => p.Index < 0))
                    this.MarcadoParaExclusao = false;

                using (IDbConnection conn = DBHelper.ConexaoBD())
                {
                    // Rows with Index -1 are left out here and, through the check above, keep the
                    // quotation queued.
                    foreach (var lote in this.Itens.Where(p => p.Index >= 0).GroupBy(g => g.Index))
                    {
                        // Collects the items of this batch, in load order, as the list sent to the
                        // API.
                        List<CotacaoItem> itens = this.Itens.Where(p => p.Index == lote.Key).ToList();

                        // On success each item's local row is marked, and the batch's queue rows
                        // are deleted together by their ids, joined like 12,13,14. On failure the
                        // rows stay queued and the flag is cleared.
                        if (CotacaoItem.ExportarItensSGWeb(itens, cotacao.CotacaoCodigo, cotacao.CotacaoEmpresa))
                        {
                            foreach(var item in itens)
                                CotacaoItem.AtualizarCotacaoSG(cotacao.CotacaoCodigo, cotacao.CotacaoEmpresa, item.CodigoInterno, (int)Empresa.ObterCodigo(item.CnpjEmpresaItem), conn);

                            CotacaoItem.ExcluirDaFilaDeIntegracao(string.Join(",", itens.Select(p => p.Id.ToString()).ToArray()), conn);
                        }
                        else
                            this.MarcadoParaExclusao = false;
                    }
                }
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Mirror of IntegraItem for ItensExcluir, calling the delete endpoint per batch; a skipped
        /// row or a failed batch clears the flag the same way.
        /// </summary>
        private void IntegraItemExclusao(FilaSGWeb cotacao)
        {
            try
            {
                if (this.ItensExcluir.Any(p => p.Index < 0))
                    this.MarcadoParaExclusao = false;

                using (IDbConnection conn = DBHelper.ConexaoBD())
                {
                    foreach (var lote in this.ItensExcluir.Where(p => p.Index >= 0).GroupBy(g => g.Index))
                    {
                        List<CotacaoItem> itens = this.ItensExcluir.Where(p => p.Index == lote.Key).ToList();
                        
                        if (CotacaoItem.ExcluirItensSGWeb(itens, cotacao.CotacaoCodigo, cotacao.CotacaoEmpresa))
                        {
                            foreach (var item in itens)
                                CotacaoItem.AtualizarCotacaoSG(cotacao.CotacaoCodigo, cotacao.CotacaoEmpresa, item.CodigoInterno, (int)Empresa.ObterCodigo(item.CnpjEmpresaItem), conn);

                            CotacaoItem.ExcluirDaFilaDeIntegracao(string.Join(",", itens.Select(p => p.Id.ToString()).ToArray()), conn);
                        }
                        else
                            this.MarcadoParaExclusao = false;
                    }
                }
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Entry point for one queue row. Fornecedores, Itens and ItensExcluir are read without
        /// null checks, so for operations 1 and 2 the three Carregar methods must run first.
        /// Operation values other than 1, 2 and 4 match no case, so nothing is sent and the row
        /// stays queued.
        /// </summary>
        public void Integrar(FilaSGWeb cotacao)
        {
            try
            {
                switch(cotacao.Operacao)
                {
                    case 1:
                    case 2:

                        // Suppliers and items are sent only after the header is accepted; a failed
                        // header leaves all rows queued and ends this call.
                        if (ExportarSGWeb(cotacao))
                        {
                            foreach (var fornecedor in this.Fornecedores)
                            {
                                // Same retry rule as for items: only suppliers without an error,
                                // or with a code from the connection-failure list, are sent; the
                                // rest clear the flag.
                                if ((fornecedor.PossuiErro && Http.CODIGOS_FALHA_CONEXAO.Split(',').Contains(fornecedor.HttpCodigoRetorno.ToString())) || !fornecedor.PossuiErro)
                                {
                                    if (fornecedor.Integrar())
                                    {
                                        // Marks the local cotacao_forn row, found by the supplier
                                        // code looked up from its Cnpj, then drops the supplier's
                                        // own queue row.
                                        fornecedor.AtualizarCotacaoSG(cotacao.CotacaoCodigo, cotacao.CotacaoEmpresa, Fornecedor.RecuperaCodigoPeloCNPJ(fornecedor.Cnpj));
                                        fornecedor.ExcluirDaFilaDeIntegracao();
                                    }
                                    else
                                        this.MarcadoParaExclusao = false;
                                }
                                else
                                    this.MarcadoParaExclusao = false;
                            }

                            // Items go after suppliers and deletions after items; each of these
                            // steps can clear the flag but never sets it.
                            IntegraItem(cotacao);

                            IntegraItemExclusao(cotacao);

                            // Only when the header, every supplier and every item batch went
                            // through are this quotation's queue row deleted and the local cotacao
                            // row updated.
                            if (this.MarcadoParaExclusao)
                            {
                                ExcluirDaFilaDeIntegracao(cotacao);
                                AtualizarCotacaoSG(cotacao.CotacaoCodigo, cotacao.CotacaoEmpresa);
                            }
                        }
                        break;

                    case 4:

                        // Deletes the whole quotation remotely. On success, every queue row of
                        // this quotation and company with an id up to this one is removed, while
                        // rows queued after it stay. On failure the error is recorded and nothing
                        // is deleted.
                        ExcluirSGWeb(cotacao);

                        if(this.MarcadoParaExclusao)
                            ExcluirCotacaoCompletaDaFilaDeIntegracao(cotacao);

                        break;
                }
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, System.Reflection.MethodBase.GetCurrentMethod());

                throw;
            }
        }

        /// <summary>
        /// Sends only a status change: status 2 when the queue operation is 5, otherwise 3. The
        /// queue row is removed on success; on failure it stays and the response goes to Erro.
        /// </summary>
        public void AtualizarStatusDigitacaoWeb(FilaSGWeb cotacao)
        {
            try
            {
                HttpResponseMessage response = Http.Put($"{Http.BaseUrl}/terceiros/cotacoes-etl/empresas/{Empresa.ObterCnpj(cotacao.CotacaoEmpresa)}/cotacoes/{cotacao.CotacaoCodigo}/status/{(cotacao.Operacao == 5 ? 2 : 3)}");

                if (response.IsSuccessStatusCode)
                    ExcluirDaFilaDeIntegracao(cotacao);
                else
                    new Erro(NOME_TABELA).Registrar(cotacao.Id, response);
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Deletes only the given queue row, not the supplier or item rows of the quotation.
        /// </summary>
        private void ExcluirDaFilaDeIntegracao(FilaSGWeb cotacao)
        {
            try
            {
                DBHelper.ExecutaInstrucaoSQL($"delete from cotacao_sgweb where id = {cotacao.Id}", false);
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, System.Reflection.MethodBase.GetCurrentMethod());

                throw;
            }
        }

        /// <summary>
        /// The id &lt;= bound keeps entries queued after this delete request for the same
        /// quotation.
        /// </summary>
        private void ExcluirCotacaoCompletaDaFilaDeIntegracao(FilaSGWeb cotacao)
        {
            try
            {
                DBHelper.ExecutaInstrucaoSQL($"delete from cotacao_sgweb where id <= {cotacao.Id} and cotacao_codigo = {cotacao.CotacaoCodigo} and cotacao_empresa = {cotacao.CotacaoEmpresa}", false);
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, System.Reflection.MethodBase.GetCurrentMethod());

                throw;
            }
        }

        /// <summary>
        /// Marks the local cotacao row of this quotation and company with integrada = 3 after a
        /// full send.
        /// </summary>
        private void AtualizarCotacaoSG(int codigoCotacao, int codigoEmpresa)
        {
            try
            {
                DBHelper.ExecutaInstrucaoSQL($"update cotacao set integrada = 3 where ctc_cod = {codigoCotacao} and ctc_empresa = {codigoEmpresa}", false);
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, System.Reflection.MethodBase.GetCurrentMethod());

                throw;
            }
        }

        /// <summary>
        /// Posts this object's DataMember fields as JSON to the company's quotation endpoint, with
        /// the company named by the Cnpj that Empresa returns for its code. Success sets the flag,
        /// which later steps may clear. Failure registers the response against the queue row and
        /// returns false.
        /// </summary>
        private bool ExportarSGWeb(FilaSGWeb cotacao)
        {
            try
            {
                HttpResponseMessage response = Http.Post($"{Http.BaseUrl}/terceiros/cotacoes-etl/empresas/{Empresa.ObterCnpj(cotacao.CotacaoEmpresa)}", JsonConvert.SerializeObject(this));

                if (response.IsSuccessStatusCode)
                {
                    this.MarcadoParaExclusao = true;
                    return true;
                }

                new Erro(NOME_TABELA).Registrar(cotacao.Id, response);
                return false;
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, System.Reflection.MethodBase.GetCurrentMethod());

                throw;
            }
        }

        /// <summary>
        /// Sends the remote delete for the quotation; the outcome reaches Integrar only through
        /// MarcadoParaExclusao.
        /// </summary>
        private void ExcluirSGWeb(FilaSGWeb cotacao)
        {
            try
            {
                HttpResponseMessage response = Http.Delete($"{Http.BaseUrl}/terceiros/cotacoes-etl/empresas/{Empresa.ObterCnpj(cotacao.CotacaoEmpresa)}/cotacoes/{cotacao.CotacaoCodigo}");

                if (response.IsSuccessStatusCode)
                    this.MarcadoParaExclusao = true;
                else
                    new Erro(NOME_TABELA).Registrar(cotacao.Id, response);
            }
            catch (Exception exception)
            {
                DBHelper.TrataErroLog(exception, System.Reflection.MethodBase.GetCurrentMethod());

                throw;
            }
        }
    }
}
