/*
 * Daily, non-configurable internal job whose first run is placed on the following day through
 * Helper.SetTime. It reads each distinct ncm and inicio pair in es1_agendancm that is due by the
 * system date and not yet applied. ValidaProrrogacao compares each pair with st_ncm_rfb_new. If
 * that table gives a later start, the schedule is moved to that date and skipped for now.
 * Otherwise the scheduled ncm, cest and es1_beneficio are copied into es1 for the rows joined by
 * es1_cod, and the schedule rows are marked atualizado = 1. A missing es1_agendancm table raises
 * an Info MonitorException.
 */
using System;
using System.Data;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;

namespace MideZo.Modules.Processamentos.Interno
{
    public sealed class NCMAgendados : BaseProcessamento
    {
        public override int Id()
        {
            return 104;
        }

        public override string Descricao()
        {
            return "NCM Agendados - Interno Linear Sistema";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Interno;
        }

        public override void OnConfigure()
        {   
            base.OnConfigure();
            Habilitado = true;
            Continuo = false;
            Periodicidade = Core.Model.Periodicidade.Diaria;
            Configuravel = false;
            Intervalo = 0;
            IntervaloErro = 0;
            // Keeps the first run from happening at configuration time.
            PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 0, 10, 0);
        }

        public override bool Processar()
        {
            return AtualizaNCMAgendados();
        }

        private static bool AtualizaNCMAgendados()
        {
            try
            {
                #region [ AtualizaNCMAgendados ]
                if (BaseModel.TabelaExiste("es1_agendancm"))
                {
                    // Due dates are compared against Helper.DataSistema, not DateTime.Now.
                    DateTime dataAtual = Helper.DataSistema();
                    string sql = "select ncm, inicio from es1_agendancm " +
                    "where inicio <= '" + Helper.FormataData(dataAtual) + "' " +
                    "and atualizado = 0 group by inicio, ncm order by inicio, ncm";
                    using (IDbConnection conexao = DBHelper.ConexaoBD())
                    {
                        // While this reader is open, ValidaProrrogacao and ExecutaInstrucaoSQL run
                        // their own statements through separately obtained connections.
                        using (IDataReader reader = DBHelper.RecuperaReader(sql, conexao))
                        {
                            while (reader.Read())
                            {
                                string ncm = reader.GetString(reader.GetOrdinal("ncm"));
                                DateTime inicio = reader.GetDateTime(reader.GetOrdinal("inicio"));
                                // Example: a pair due on day 10 whose ncm has inicio on day 15 in
                                // st_ncm_rfb_new is moved to day 15 and not applied. Once day 15
                                // is reached, the comparison 15 > 15 is false, so the pair is
                                // applied.
                                if (!ValidaProrrogacao(ncm, inicio))
                                {
                                    // Copies the scheduled values into es1 before the marking
                                    // step. The order matters: marking first would make this
                                    // statement's atualizado = 0 filter match nothing.
                                    sql = "update es1 inner join es1_agendancm on es1_agendancm.es1_cod = es1.es1_cod " +
                                        "set es1.es1_ncm = es1_agendancm.ncm, es1.es1_cest = es1_agendancm.cest, " +
                                        "es1.es1_beneficio = es1_agendancm.es1_beneficio " +
                                        "where es1_agendancm.ncm = '" + ncm.Replace("'", "''") + "' " +
                                        "and es1_agendancm.inicio = '" + Helper.FormataData(inicio) + "' " +
                                        "and es1_agendancm.atualizado = 0";
                                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql);
                                    // Marks the pair as applied so later runs no longer select it.
                                    sql = "update es1_agendancm set atualizado = 1 " +
                                        "where ncm = '" + ncm.Replace("'", "''") + "' " +
                                        "and inicio = '" + Helper.FormataData(inicio) + "' " +
                                        "and atualizado = 0";
                                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql);
                                }

                            }
                        }
                    }
                }
                else
                    throw new MonitorException("Tabela NCM Agendados não existe.", MonitorExceptionEnum.Types.Info, Util.NumeroErroParametroDesconfigurado);
                #endregion [ AtualizaNCMAgendados ]
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }

        /// <summary>
        /// Returns true only when it has moved the pair to a later start. It returns false when
        /// st_ncm_rfb_new has no row for the ncm or its date is not later. Only the first row the
        /// reader returns is considered.
        /// </summary>
        private static bool ValidaProrrogacao(string NCM, DateTime data)
        {
            try
            {
                #region [ ValidaProrrogacao ]
                string sql = "select inicio from st_ncm_rfb_new where ncm = '" + NCM?.Replace("'", "''") + "'";
                using (IDbConnection conexao = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(sql, conexao))
                    {
                        if (reader.Read())
                        {
                            if (reader.GetDateTime(reader.GetOrdinal("inicio")) > data)
                            {
                                DateTime inicio = reader.GetDateTime(reader.GetOrdinal("inicio"));
                                // Moves only the rows still pending for this exact ncm and date,
                                // leaving pairs that were already applied untouched.
                                sql = "update es1_agendancm " +
                                    "set inicio = '" + Helper.FormataData(inicio) + "' " +
                                    "where ncm = '" + NCM?.Replace("'", "''") + "' " +
                                    "and inicio = '" + Helper.FormataData(data) + "' and atualizado = 0";
                                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql);
                                return true;
                            }
                        }
                    }
                }
                #endregion [ ValidaProrrogacao ]
            }
            catch (Exception)
            {
                throw;
            }
            return false;
        }
    }
}
