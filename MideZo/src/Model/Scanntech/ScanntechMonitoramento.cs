/*
 * Reads the status of the monitored processes that belong to processing group 4 and tells whether
 * the remote promotion server answers for any active location. ListaProcessamentosScanntech joins
 * monitor_processamentos with the group relation table, maps each row to an object and, when a
 * scheduled time of day is set, moves the next-execution date to that time. ServidorHabilitado
 * checks the SCANNTECH_HABILITADO parameter first, then loads the configuration and the active
 * locations and asks each location in turn.
 */
using System;
using System.Collections.Generic;
using System.Data;
using EvneNex.DB;

namespace MideZo.Model.Scanntech
{
    public class ScanntechMonitoramento
    {
        /// <summary>
        /// Interpolated into the query's where clause, so it decides which group of processes the
        /// list contains.
        /// </summary>
        public const int id_Grupo_Processamento_Scanntech = 4;
        public int Id { get; set; }
        public string Descricao { get; set; }
        public bool PossuiErro { get; set; }
        public string DescricaoErro { get; set; }
        public bool EmExecucao { get; set; }
        public bool Habilitado { get; set; }

        public DateTime DataHoraProximaExecucao { get; set; }

        public static List<ScanntechMonitoramento> ListaProcessamentosScanntech()
        {
            List<ScanntechMonitoramento> scanntech = new List<ScanntechMonitoramento>();
            try
            {
                var query = $@"select a.id_processamento, a.descricao, a.possui_erro, a.msg, a.running, a.habilitado, a.hora_prevista_execucao, a.data_proxima_execucao
                                 from monitor_processamentos a inner
                                 join relacao_grupo_processamento_monitor_processamento b on a.id_processamento = b.id_processamento
                                 where b.id_grupo_processamento = {id_Grupo_Processamento_Scanntech}
                                 order by a.id_processamento ";

                using (var connection = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    using (var reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader(query, connection))
                    {
                        if (DBHelper.HasRow(reader))
                        {
                            while (reader.Read())
                            {

                                ScanntechMonitoramento processo = new ScanntechMonitoramento
                                {
                                    Id = reader.GetInt32(reader.GetOrdinal("id_processamento")),
                                    Descricao = reader.GetString(reader.GetOrdinal("descricao")),
                                    Habilitado = DBHelper.RecuperaCampoReader(reader, "habilitado"),
                                    EmExecucao = DBHelper.RecuperaCampoReader(reader, "running"),
                                    PossuiErro = DBHelper.RecuperaCampoReader(reader, "possui_erro"),
                                    DescricaoErro = reader.GetString(reader.GetOrdinal("msg")),
                                    DataHoraProximaExecucao = DBHelper.RecuperaCampoReader(reader, "data_proxima_execucao")
                                };

                                // hora_prevista_execucao is a TimeSpan whose ToString gives
                                // hh:mm:ss for a time under one day, so the substrings at 0, 3 and
                                // 6 are hours, minutes and seconds; 14:05:30 becomes SetTime(date,
                                // 14, 5, 30). A null time leaves the date as it was read.
                                if (reader["hora_prevista_execucao"] != DBNull.Value)
                                {
                                    var hora = (TimeSpan)DBHelper.RecuperaCampoReader(reader, "hora_prevista_execucao");
                                    var horaTostring = hora.ToString();
                                    processo.DataHoraProximaExecucao = LinearMonitorCommons.Helper.SetTime(processo.DataHoraProximaExecucao, Convert.ToInt32(horaTostring.Substring(0, 2)), Convert.ToInt32(horaTostring.Substring(3, 2)), Convert.ToInt32(horaTostring.Substring(6, 2)));
                                }

                                scanntech.Add(processo);
                            }
                        }
                    }
                }

                return scanntech;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns false at once when the parameter is 0, without reading the database settings;
        /// otherwise returns true at the first location whose status check with "ACEPTADA"
        /// succeeds, and false when there are no active locations or none passes. Errors from
        /// ScanntechConfig or Ativos are not caught here.
        /// </summary>
        public static bool ServidorHabilitado()
        {
            if (LinearMonitorCommons.Helper.RecuperarParametro<int>("SCANNTECH_HABILITADO").Equals(0))
                return false;

            var config = new ScanntechConfig();
            var locais = ScanntechLocal.Ativos();
            foreach (var local in locais)
            {
                if (ScanntechPromocaoLote.VerificaStatusServidor(config, local, "ACEPTADA")) {
                    return true;
                }
            }
            return false;
        }
    }
}
