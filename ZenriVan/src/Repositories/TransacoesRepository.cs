/*
 * Keeps one transaction log table for each store and month of a single integration type, and
 * inserts, updates, flags and queries rows in it. TabelaLogTransacao builds the table name and
 * issues CREATE TABLE IF NOT EXISTS the first time the process sees that name. It remembers the
 * name in a static list shared by every instance. Every other method gets its table through it, so
 * the table exists before any statement runs. Text values are escaped with
 * MySqlHelper.EscapeString and put straight into the SQL text. The constructor's comment string
 * becomes the table COMMENT.
 */
using System;
using System.Collections.Generic;
using System.Data;
using ZenriVan.Interfaces;
using ZenriVan.Enums;
using ZenriVan.Models;
using MySql.Data.MySqlClient;
using EvneNex;
using EvneNex.DB;
using EvneNex.Extensions;

namespace ZenriVan.Repositories
{
    public class TransacoesRepository
    {
        /// <summary>
        /// Static, so all instances and integration types share the set of names already created in
        /// this process; it is cleared only on restart.
        /// </summary>
        private static List<string> _criadasLogTransacao { get; } = new List<string>();
        
        private readonly TipoIntegracao _integracao;
        private readonly string _sqlComment;
        public TransacoesRepository(TipoIntegracao integracao, string sqlComment = "")
        {
            _integracao = integracao;
            _sqlComment = sqlComment;
        }

        private static string Escapar(object valor)
        {
            // Null stays null, and inside an interpolated literal it prints as nothing, so a null
            // Cpf is written as ''.
            return valor == null ? null : MySqlHelper.EscapeString(valor.ToString());
        }

        public string TabelaLogTransacao(int filial, DateTime data)
        {
            // The store is padded to three digits and followed by the lowercased integration name
            // and the yyMM of data; store 7 gives "log007…", and store 1234 keeps all four digits.
            string nomeTabela = string.Format("log{0:000}{1}{2:yyMM}", filial, _integracao.ToNomeIntegracao().ToLower(), data);

            // Only the in-memory list is checked; after a restart the CREATE runs again, and IF
            // NOT EXISTS makes that a no-op for existing tables.
            if (!_criadasLogTransacao.Contains(nomeTabela))
            {
                DBHelper.ExecutaInstrucaoSQL(
                    "CREATE TABLE IF NOT EXISTS `" + nomeTabela + "` (" +
                    "`id` VARCHAR(36) NOT NULL," +
                    "`rv` VARCHAR(10) NOT NULL DEFAULT ''," +
                    "`caixa` VARCHAR(5) NOT NULL DEFAULT ''," +
                    "`loja` SMALLINT(3) NOT NULL," +
                    "`data` DATE NULL DEFAULT NULL," +
                    "`status` SMALLINT(1) NOT NULL DEFAULT '0'," +
                    "`tipo_cancelamento` SMALLINT(2) DEFAULT NULL," +
                    "`cpf` VARCHAR(14) NOT NULL DEFAULT ''," +
                    "`json_retorno` LONGTEXT NULL DEFAULT NULL ," +
                    "`possui_erro` SMALLINT(1) NOT NULL DEFAULT '0'," +
                    "`data_requisicao` DATE NULL DEFAULT NULL," +
                    "`hora_requisicao` VARCHAR(8) NOT NULL DEFAULT ''," +
                    "`identificar` SMALLINT(1) NOT NULL DEFAULT 1, " +
                    "PRIMARY KEY (`id`))" +
                    $"COMMENT='{Escapar(_sqlComment)}'");

                // The name is remembered once the statement has run, whatever its result.
                _criadasLogTransacao.Add(nomeTabela);
            }

            return nomeTabela;
        }

        /// <summary>
        /// Dates are written as yyyy/MM/dd, flags as 0/1, and a null TipoCancelamento as SQL null.
        /// A repeated id hits the primary key, and the outcome is what ExecutaInstrucaoSQL returns.
        /// </summary>
        public bool CriarTransacao(Transacao transacao)
        {
            return DBHelper.ExecutaInstrucaoSQL(
                "INSERT INTO `" + TabelaLogTransacao(transacao.Loja, transacao.Data) + "` (`id`,`rv`,`caixa`,`loja`, `data`, `status`," +
                 "`tipo_cancelamento`,`cpf`, `json_retorno`, `possui_erro`, `data_requisicao`, `hora_requisicao`,`identificar`) " +
                $"VALUES ('{Escapar(transacao.Id)}','{Escapar(transacao.Rv)}', '{Escapar(transacao.Caixa)}', {transacao.Loja}, '{transacao.Data:yyyy/MM/dd}', {transacao.Status}, " +
                $"{(transacao.TipoCancelamento == null ? "null" : ((int)transacao.TipoCancelamento).ToString())},'{Escapar(transacao.Cpf)}', '{Escapar(transacao.JsonRetorno)}', {Convert.ToInt16(transacao.PossuiErro)}, " +
                $"'{transacao.DataRequisicao:yyyy/MM/dd}', '{Escapar(transacao.HoraRequisicao)}', {Convert.ToInt16(transacao.Identificar)});"
              );
        }

        /// <summary>
        /// Updates the row in the table picked by the transaction's own Loja and Data; id, rv,
        /// caixa, loja, data and identificar are left unchanged.
        /// </summary>
        public bool AtualizarTransacao(Transacao transacao)
        {
            return DBHelper.ExecutaInstrucaoSQL
            (
                "UPDATE `" + TabelaLogTransacao(transacao.Loja, transacao.Data) + "` SET " +
                $"`status` = {transacao.Status}, " +
                "`tipo_cancelamento` = " + (transacao.TipoCancelamento == null ? "null" : ((int)transacao.TipoCancelamento).ToString()) + ", " +
                "`cpf` = '" + Escapar(transacao.Cpf) + "', " +
                "`json_retorno` = '" + Escapar(transacao.JsonRetorno) + "', " +
                $"`possui_erro` = {Convert.ToInt16(transacao.PossuiErro)}, " +
                $"`data_requisicao` = '{transacao.DataRequisicao:yyyy/MM/dd}', " +
                "`hora_requisicao` = '" + Escapar(transacao.HoraRequisicao) + "' " +
                "WHERE `id` = '" + Escapar(transacao.Id) + "';"
            );
        }

        public bool AtualizarTransacao(int loja, string id, DateTime data, string jsonResponse, int status, string cpf, bool identificar = true)
        {
            // The single data value picks the month table and also supplies both data_requisicao
            // and hora_requisicao.
            var sql= "UPDATE `" + TabelaLogTransacao(loja, data) + "` SET " +
                $"status =  {status}," +
                $" json_retorno = '{Escapar(jsonResponse)}'," +
                $" data_requisicao = '{data:yyyy/MM/dd}',"+
                $" hora_requisicao = '{data:HH:mm:ss}',";
            // An empty cpf keeps the stored value instead of clearing it.
            if (!string.IsNullOrEmpty(cpf)) {
                sql += $" cpf = '{Escapar(cpf)}',";
            }
                // Every earlier item ends with a comma, and identificar is always present as the
                // last item, so the SET list is always well formed.
                sql += $" identificar = {Convert.ToInt16(identificar)} " +
                "where id = '" + Escapar(id) + "'";

           return DBHelper.ExecutaInstrucaoSQL(sql);
        }
        
        public bool AtualizarTransacaoCancelamento(int loja, string id, DateTime data, string JsonResponse, int statusTransacao, TipoCancelamento tipoCancelamento)
        {
            // A null response is stored as an empty string.
            return DBHelper.ExecutaInstrucaoSQL(string.Format("UPDATE `{0}` SET status =  {1}, json_retorno = '{2}', data_requisicao = '{3:yyyy/MM/dd}', hora_requisicao = '{4:HH:mm:ss}', tipo_cancelamento = {5} where id = '{6}'", TabelaLogTransacao(loja, data), statusTransacao, Escapar(JsonResponse ?? ""), data, data, (int)tipoCancelamento, Escapar(id)));
        }

        public bool ErroTransacao(int loja, string id, string rv, string caixa, DateTime data)
        {
            // An empty lookup result counts as a missing row, and a minimal row is inserted so the
            // flag update that follows has something to change.
            if (string.IsNullOrEmpty(DBHelper.LerNome(TabelaLogTransacao(loja, data), "id = '" + Escapar(id) + "'", "id", "C", "", "")))
            {
                CriarTransacao(new Transacao()
                {
                    Id = id,
                    Rv = rv,
                    Caixa = caixa,
                    Loja = Convert.ToInt16(loja),
                    Data = data,
                    DataRequisicao = data,
                    HoraRequisicao = data.ToString("HH:mm:ss")
                });
            }

            // The result is that of the flag update, not of the insert.
            return ErroTransacao(loja, id, data);
        }

        public bool ErroTransacao(int loja, string id, DateTime data)
        {
            var nomeTabela = TabelaLogTransacao(loja, data);
            return DBHelper.ExecutaInstrucaoSQL($"UPDATE `{nomeTabela}` SET possui_erro = 1 where id = '{Escapar(id)}'", true);
        }
        
        public List<Models.Transacao> BuscarTransacoes(DateTime inicio, DateTime fim, int loja, int caixa, (int, int)? intervaloCupom = null, int? limit = null)
        {
            List<Models.Transacao> listTransacao = new List<Models.Transacao>();
            
            // The table is chosen from inicio alone, so a range that crosses months is rejected
            // before the order check; day 5 to day 2 of one month passes this check and fails the
            // next.
            if (inicio.PrimeiraDataDoMes() != fim.PrimeiraDataDoMes())
            {
                throw new ArgumentException("As datas devem estar dentro do mesmo mês e ano");
            }
            
            if (inicio > fim)
            {
                throw new ArgumentException("Data final deve ser maior que a data inicial");
            }
            
            string nomeTabela = TabelaLogTransacao(loja, inicio);
            
            string sql = $"select * from {nomeTabela} where data between '{inicio:yyyy-MM-dd}' and '{fim:yyyy-MM-dd}' and caixa = {caixa}";

            if (intervaloCupom != null)
            {
                // The cupom range filters the rv column, inclusive at both ends.
                sql += $" and rv between {intervaloCupom?.Item1} and { intervaloCupom?.Item2}";
            }
            
            if (limit != null)
            {
               sql += $" limit {limit}";
            }
            
            using (IDbConnection cn = DBHelper.ConexaoBD(BancoConexao.Emporium))
            {
                using (var dados = DBHelper.RecuperaReader(sql, cn))
                {
                    while (dados.Read())
                    {
                        // Each row is mapped by Transacao.Fill.
                        listTransacao.Add(Transacao.Fill(dados));
                    }
                }
            }

            return listTransacao;
        }
        
        public string NomeStatusTransacao(Transacao transacao)
        {
            // Only these two integrations have status names; a number outside their enum prints as
            // the number itself, and any other integration gets "não definido (n)".
            switch (_integracao)
            {
                case TipoIntegracao.MERCAFACIL:
                    return ((Enums.Mercafacil.StatusTransacao)transacao.Status).ToString();
                case TipoIntegracao.CRESCEVENDAS:
                    return ((Enums.CresceVendas.StatusTransacao)transacao.Status).ToString();

            }
            return $"não definido ({transacao.Status})";
        }
    }
}
