/*
 * Keeps a remote list of warehouses in step with local stock data, using the table
 * scanntech_depositos as the record of what has already been sent. PendentesTransmissao and
 * PendentesExclusao compare the company/warehouse pairs in a caller-supplied product temp table
 * against that record. They return the entries that must be created, updated or deleted. Each
 * returned instance then goes through TransmitirDeposito, AtualizarDeposito or ExcluirDeposito.
 * These call the remote API first and change scanntech_depositos only after the request returns,
 * so a failed call leaves the local record as it was.
 */
using System;
using System.Data;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using System.Reflection;
using System.Runtime.Serialization;
using MideZo.Modules.Tarefas;
using LinearMonitorCommons.Model;
using LinearMonitorCommons.DB;
using Newtonsoft.Json;

namespace MideZo.Model.Scanntech
{
    [DataContract]
    public class ScanntechStockDepositos
    {
        /// <summary>
        /// "id" carries the local warehouse code (es1_alx) and "store_id" the company code.
        /// </summary>
        [DataMember(Name = "id")]
        public string? CodigoDeposito { get; set; }
        [DataMember(Name = "store_id")]
        public string? EmpresaCodigo { get; set; }
        [DataMember(Name = "description")]
        public string? DescricaoDeposito { get; set; }
        /// <summary>
        /// Set only by PendentesTransmissao as 1/0 flags, with exactly one of the two being 1.
        /// IgnoreDataMember keeps them out of the JSON, since Newtonsoft serializes only DataMember
        /// properties of a DataContract type.
        /// </summary>
        [IgnoreDataMember]
        public int Novo { get; set; }
        [IgnoreDataMember]
        public int Atualizar { get; set; }


        public static List<ScanntechStockDepositos> PendentesTransmissao(string tempProdutos)
        {
            var list = new List<ScanntechStockDepositos>();
            // The temp name is taken before try so that the finally block can pass it on even when
            // creating the table fails.
            var tabelaTemp = DBHelper.RetornaNomeTabelaTemporaria();
            try
            {
                // Builds one row per company/warehouse pair found in the products, limited to
                // companies active in scanntech_locais. Every row gets the same fixed description,
                // and that text is what gets compared and sent.
                var consulta = $@"create table {tabelaTemp} select p.es1_empresa, p.es1_alx, 
                'ESTOQUE INTERNO EMPRESA' as tab_desc 
                from {tempProdutos} p inner join scanntech_locais l on l.emp_codigo = p.es1_empresa and l.ativo = 1 
                group by p.es1_empresa, p.es1_alx";

                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(consulta);

                // Left join against what was already sent. No match means the warehouse is new,
                // and a match with a different description means it needs updating. Matches with
                // the same description are filtered out.
                consulta = $@"select l.es1_empresa as lin_es1_empresa, l.es1_alx as lin_es1_alx, l.tab_desc as lin_descricao, 
                sc.es1_empresa as scan_es1_empresa, sc.es1_alx as scan_es1_alx, sc.descricao as scan_descricao 
                from {tabelaTemp} l 
                left join scanntech_depositos sc on sc.es1_empresa = l.es1_empresa and sc.es1_alx = l.es1_alx 
                where sc.es1_empresa is null or l.tab_desc <> sc.descricao 
                order by l.es1_empresa, l.es1_alx";

                using (var conexao = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (var reader = DBHelper.RecuperaReader(consulta, conexao!))
                {
                    while (reader.Read())
                    {
                        var estoqueDeposito = new ScanntechStockDepositos();
                        estoqueDeposito.CodigoDeposito = reader.GetString(reader.GetOrdinal("lin_es1_alx"));
                        estoqueDeposito.EmpresaCodigo = reader.GetString(reader.GetOrdinal("lin_es1_empresa"));
                        estoqueDeposito.DescricaoDeposito = reader.GetString(reader.GetOrdinal("lin_descricao"));

                        // scan_descricao is null only when the join found no sent row. For
                        // example, pair (1, 5) missing from scanntech_depositos gives Novo=1,
                        // Atualizar=0.
                        if (reader.IsDBNull(reader.GetOrdinal("scan_descricao")))
                        {
                            estoqueDeposito.Novo = 1;
                            estoqueDeposito.Atualizar = 0;
                        }
                        else
                        {
                            estoqueDeposito.Novo = 0;
                            estoqueDeposito.Atualizar = 1;
                        }

                        list.Add(estoqueDeposito);

                    }
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                // throw; rethrows the original exception with its stack trace after it has been
                // logged.
                throw;
            }
            finally
            {
                // Runs after success and failure alike, so the temp table name is always handed to
                // ExcluirCopiaTabela.
                Util.ExcluirCopiaTabela(tabelaTemp);
            }

            return list;
        }

        public static List<ScanntechStockDepositos> PendentesExclusao(string tempProdutos)
        {
            var lista = new List<ScanntechStockDepositos>();
            var tabelaTemp = DBHelper.RetornaNomeTabelaTemporaria();

            try
            {
                // Here the description comes from st_almoxarifado, matched on tab_cod, instead of
                // the fixed text used for transmission.
                var sqlEstoqueDeposito = $@"create table  {tabelaTemp} select p.es1_empresa, p.es1_alx, a.tab_desc 
                from {tempProdutos} p inner join scanntech_locais l on l.emp_codigo = p.es1_empresa and l.ativo = 1 
                inner join st_almoxarifado a where a.tab_cod = p.es1_alx group by p.es1_empresa, p.es1_alx";

                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sqlEstoqueDeposito);

                // Reverse direction: every sent warehouse with no pair in the current product data
                // (l.tab_desc null) is listed for deletion. Fields are read from the scan_ columns
                // because the lin_ ones are null for these rows.
                sqlEstoqueDeposito = $@"select sc.es1_empresa as scan_es1_empresa, sc.es1_alx as scan_es1_alx, sc.descricao as scan_descricao, 
                l.es1_empresa as lin_es1_empresa, l.es1_alx as lin_es1_alx, l.tab_desc as lin_descricao 
                from scanntech_depositos sc 
                left join {tabelaTemp} l on l.es1_empresa = sc.es1_empresa and l.es1_alx = sc.es1_alx 
                where l.tab_desc is null order by sc.es1_empresa, sc.es1_alx";

                using (var conexao = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                using (var readerEstoqueDeposito = DBHelper.RecuperaReader(sqlEstoqueDeposito, conexao!))
                {
                    while (readerEstoqueDeposito.Read())
                    {
                        var estoqueDeposito = new ScanntechStockDepositos();
                        estoqueDeposito.CodigoDeposito = readerEstoqueDeposito.GetString(readerEstoqueDeposito.GetOrdinal("scan_es1_alx"));
                        estoqueDeposito.EmpresaCodigo = readerEstoqueDeposito.GetString(readerEstoqueDeposito.GetOrdinal("scan_es1_empresa"));
                        estoqueDeposito.DescricaoDeposito = readerEstoqueDeposito.GetString(readerEstoqueDeposito.GetOrdinal("scan_descricao"));
                        lista.Add(estoqueDeposito);
                    }
                }
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
            finally
            {
                Util.ExcluirCopiaTabela(tabelaTemp);
            }

            return lista;
        }

        public void TransmitirDeposito(ScanntechConfig config)
        {
            try
            {
                // Creation uses "0" as the id segment, while update and delete pass the real
                // warehouse code.
                var url = ApiURL.ScanntechStockUrlDeposito(config, "0");
                var dados = JsonConvert.SerializeObject(this);

                // The request comes before the insert, so a failing call jumps to catch and no
                // local row is written.
                HttpRequest.Request(url, dados, HttpRequest.ScanntechHeaders(config), "POST").Close();

                // Company and warehouse codes are placed unquoted, so they must hold numeric text.
                // The description is wrapped by EscaparTexto.
                var sqlInsert = $@"insert into scanntech_depositos values 
                ({this.EmpresaCodigo}, {this.CodigoDeposito}, '{EscaparTexto(this.DescricaoDeposito)}')";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sqlInsert);
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        public void AtualizarDeposito(ScanntechConfig config, string CodigoDeposito)
        {
            try
            {
                // The URL uses the CodigoDeposito parameter, while the SQL below uses
                // this.CodigoDeposito.
                var url = ApiURL.ScanntechStockUrlDeposito(config, CodigoDeposito);
                var dados = JsonConvert.SerializeObject(this);

                HttpRequest.Request(url, dados, HttpRequest.ScanntechHeaders(config), "PUT").Close();

                // replace into overwrites a row that clashes on a key, or inserts one if none
                // exists.
                var sqlInsert = $@"replace into scanntech_depositos values 
                ({this.EmpresaCodigo}, {this.CodigoDeposito}, '{EscaparTexto(this.DescricaoDeposito)}')";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sqlInsert);
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        public void ExcluirDeposito(ScanntechConfig config, string CodigoDeposito)
        {
            try
            {
                var url = ApiURL.ScanntechStockUrlDeposito(config, CodigoDeposito);
                // DELETE is sent with an empty body. The local row is removed by company and
                // warehouse only after the call returns.
                var dados = "";
                HttpRequest.Request(url, dados, HttpRequest.ScanntechHeaders(config), "DELETE").Close();

                var sqlDelete = $@"delete from scanntech_depositos 
                where es1_empresa = {EmpresaCodigo} and es1_alx = {this.CodigoDeposito}";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sqlDelete);
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Doubles backslashes and single quotes so the value fits inside a single-quoted MySQL
        /// literal. For example, Caixa d'agua becomes Caixa d''agua, and null becomes an empty
        /// string.
        /// </summary>
        private static string EscaparTexto(string? valor)
        {
            return (valor ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }
    }
}
