/*
 * Continuous internal job that runs every 600 seconds, starting as soon as it is configured. It
 * reads this month's logtef table, whose name is logtef followed by the two-digit year and
 * two-digit month. From it, it collects the distinct non-empty instituicao, bandeira and
 * autorizadora triples. Each triple with no exact match in st_instituicaocartaotef is saved
 * through a Map keyed on tab_cod. That key is either reused from a row with the same description
 * and null or equal codes, or taken from Util.ProximoCodigo. The first unsuccessful save stops the
 * loop and makes the run return false.
 */
using MideZo.Core.Modules.Processamentos;
using MideZo.Model.Interno;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using EvneNex.Data;
using EvneNex.DB;

namespace MideZo.Modules.Processamentos.Interno
{
    public sealed class ImportacaoInstituicaoTef : BaseProcessamento
    {
        private readonly Map map1;

        public override int Id()
        {
            return 106;
        }

        public override string Descricao()
        {
            return "Importação Instituição TEF - Automático";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Interno;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = true;
            Continuo = true;
            Periodicidade = Core.Model.Periodicidade.Segundos;
            Configuravel = true;
            Intervalo = 600;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now;
        }

        public override bool Processar()
        {
            try
            {
                return CadastrarInstituicoesTEF();
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Returns true when this month's table does not exist, when every triple already exists,
        /// or when every save succeeds. It returns false only when a save reports failure.
        /// </summary>
        private bool CadastrarInstituicoesTEF()
        {
            bool executadocomExito = true;
            try
            {
                DateTime dataAtual = DateTime.Now;
                // The table name follows the current month, so a run early in a month reads only
                // that month's log and not the previous one.
                string nomeTabela = string.Format("logtef{0:yyMM}", dataAtual);
                if (EvneNex.DB.DBHelper.TabelaExistente(nomeTabela))
                {
                    // All rows are collected first, so the reader is closed before the loop below
                    // reuses conn for counts, lookups and saves.
                    var lTef = new List<MLogTef>();
                    string sql = "select distinct instituicao,bandeira,autorizadora from " + nomeTabela + " " +
                       "where instituicao <> '' " +
                       "order by instituicao, bandeira, autorizadora ";
                    using (IDbConnection conn = EvneNex.DB.DBHelper.ConexaoBD())
                    {
                        using (IDataReader reader = EvneNex.DB.DBHelper.RecuperaReader(sql, conn))
                        {
                            while (reader.Read())
                            {
                                var tef = new MLogTef
                                {
                                    Autorizadora = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "autorizadora"),
                                    Bandeira = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "bandeira"),
                                    Instituicao = EvneNex.DB.DBHelper.RecuperaCampoReader(reader, "instituicao")
                                };
                                lTef.Add(tef);
                            }
                        }
                        foreach (var t in lTef)
                        {
                            // Exact-match test. Quotes in the description are doubled, while
                            // bandeira and autorizadora are inserted unquoted as numeric values.
                            string where = string.Format("tab_desc = '{0}' and cod_bandsitef={1} and cod_autorsitef={2}", t.Instituicao?.Replace("'", "''"), t.Bandeira, t.Autorizadora);
                            if (EvneNex.DB.DBHelper.RecuperaQuantidadeRegistroTabela("st_instituicaocartaotef", conn, where).Equals(0))
                            {
                                where = string.Format("tab_desc = '{0}' and(cod_bandsitef is null or cod_bandsitef = {1}) and(cod_autorsitef is null or cod_autorsitef = {2})", t.Instituicao?.Replace("'", "''"), t.Bandeira, t.Autorizadora);
                                // The looser filter also accepts rows whose codes are still null.
                                // For example, an existing row for the same description with null
                                // cod_bandsitef is found here, and its tab_cod is reused as the
                                // key for the save.
                                string sCodigo = EvneNex.DB.DBHelper.LerNome("st_instituicaocartaotef", where, "tab_cod", "C", "", "", conn);
                                // No matching row gives an empty result, which becomes 0 and then
                                // leads to a new code from Util.ProximoCodigo.
                                if (string.IsNullOrEmpty(sCodigo))
                                    sCodigo = "0";
                                long lCodigo = Convert.ToInt64(sCodigo);
                                if (lCodigo.Equals(0))
                                    lCodigo = Util.ProximoCodigo("st_instituicaocartaotef", "tab_cod");
                                var map = new Map();
                                map.Add("tab_cod", lCodigo, Map.TipoDadoX.int_, Map.TipoKeyX.isKey);
                                map.Add("tab_desc", t.Instituicao, Map.TipoDadoX.string_, Map.TipoKeyX.isNormal);
                                // tab_valor is always saved as 0.
                                map.Add("tab_valor", 0, Map.TipoDadoX.int_, Map.TipoKeyX.isNormal);
                                map.Add("cod_bandsitef", t.Bandeira, Map.TipoDadoX.int_, Map.TipoKeyX.isNormal);
                                map.Add("cod_autorsitef", t.Autorizadora, Map.TipoDadoX.int_, Map.TipoKeyX.isNormal);
                                // Saves that already succeeded for earlier triples remain when a
                                // later save fails and the loop breaks.
                                executadocomExito = map.Salvar("st_instituicaocartaotef", "Cadastro Tabela Instituição TEF", string.Format("Descrição: {0} - Código: {1}", t.Instituicao, lCodigo), conn).ExecutadocomExito;
                                if (!executadocomExito)
                                    break;
                            }
                        }

                    }
                }
            }
            catch
            {
                throw;
            }
            return executadocomExito;
        }
    }
}
