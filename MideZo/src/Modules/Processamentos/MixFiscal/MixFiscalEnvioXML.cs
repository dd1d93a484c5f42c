/*
 * Sends authorized NFe, NFCe and third-party NFe XMLs to MixFiscal, one day at a time. Executar
 * checks the envioxml flag and then calls Processar. Processar first prunes old send logs, then
 * expands each company with INTEGRACAO_FISCAL = 2 into every branch that shares its
 * emp_perfilfigura. For each branch, RecuperaUltimoEnvio gives the first day not yet sent. Every
 * day from there through yesterday is transmitted and then recorded in mxf_envio_xml, so the next
 * run resumes after the last recorded day.
 */
using MideZo.Core.Modules.Processamentos;
using MideZo.Model.MixFiscal;
using LinearMonitorCommons;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using static LinearMonitorCommons.DB.DBHelper;

namespace MideZo.Modules.Processamentos.MixFiscal
{
    
    public sealed class MixFiscalEnvioXML : BaseProcessamento
    {



        public override int Id()
        {
            return 121;
        }

        public override string Descricao()
        {
            return "Integração MixFiscal - Envio de XMLs NFe/NFCe";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Integracoes;
        }

        /// <summary>
        /// The job is enabled by default, not configurable and runs daily. Its first run is set
        /// with Helper.SetTime on tomorrow's date with 22, 0, 0.
        /// </summary>
        public override void OnConfigure()
        {
            base.OnConfigure();
            base.Habilitado = true;
            base.Continuo = false;
            base.Periodicidade = MideZo.Core.Model.Periodicidade.Diaria;
            base.Configuravel = false;
            base.Intervalo = 0;
            base.IntervaloErro = 0;
            base.PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 22, 0, 0);
        }


        /// <summary>
        /// Only a flag value of exactly "0" blocks the run with an alert. Failures, including that
        /// alert, are registered on processamento when it is not null and are never rethrown.
        /// </summary>
        public override void Executar(MideZo.Core.Model.Processamento processamento)
        {
            try
            {
                //OBS: Antes de processar, verificar se o servico esta habilitado no banco
                if (EvneNex.DB.DBHelper.LerNome("integracaomixfiscal", "id > 0", "envioxml", "C", "", "", null) == "0")
                    throw new MonitorException("Integração MixFiscal - Envio XML não habilitada", MonitorExceptionEnum.Types.Alerta, Util.NumeroErroParametroDesconfigurado);

                if (this.Processar())
                {
                    processamento.Atualiza();
                }
            }
            catch (Exception ex)
            {
                if (processamento != null)
                    processamento.RegistraFalha(ex);
            }
        }

        public override bool Processar()
        {
            try
            {
                // Truncating to midnight makes comparisons with the date-only values from
                // RecuperaUltimoEnvio work in whole days.
                DateTime hoje = Helper.DataSistema();
                hoje = hoje.Date;
                DateTime ontem = hoje.AddDays(-1);
                DateTime dataEnvio;
                // Log pruning runs before any sending, so a failure there stops the whole pass.
                Manutencao_Logs_MixFiscal();
                string sql = @"select empresa from parametro where pr_chave = 'INTEGRACAO_FISCAL' 
                and pr_valor = '2' order by empresa";
                using (var conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                    using (IDataReader dr = DBHelper.RecuperaReader(sql, conn, -1, CommandBehavior.Default))
                        while (dr.Read())
                        {
                            // The empresa column is read as a 16-bit integer. If two companies
                            // with the parameter share a profile, their branches come up twice.
                            // The second pass finds yesterday already recorded and sends nothing.
                            List<int> filiais = GrupoFiliais(dr.GetInt16(dr.GetOrdinal("empresa")));
                            foreach (int filial in filiais)
                            {
                                dataEnvio = RecuperaUltimoEnvio(filial);
                                // Example: if today is day D and the last recorded day is D-3,
                                // dataEnvio is D-2 and the loop sends D-2 and D-1. If D-1 is
                                // already recorded, dataEnvio is D and nothing is sent.
                                if (dataEnvio <= ontem)
                                {
                                    dynamic transmitirXML = new object();

                                    // Importar NFE AUTORIZADAS
                                    for (DateTime d = dataEnvio; d <= ontem; d = d.AddDays(1))
                                    {
                                        transmitirXML = new MixFiscalTransmitirXML();
                                        lock (transmitirXML)
                                        {
                                            transmitirXML.TransmitirXMLNFe(filial, d);
                                        }
                                        lock (transmitirXML)
                                        {
                                            transmitirXML.TransmitirXMLNFCe(filial, d);
                                        }
                                        lock (transmitirXML)
                                        {
                                            transmitirXML.TransmitirXMLNFeTerceiros(filial, d);
                                        }
                                        // The day is recorded only after all three transmissions
                                        // return. If one throws, that day stays unrecorded and the
                                        // next run starts again from it.
                                        sql = string.Format(@"replace into mxf_envio_xml values 
                                    ({0}, '{1}')", filial, Helper.FormataData(d));
                                        EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql);
                                    }
                                }
                            }
                        }
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Reads the given company's emp_perfilfigura and returns the codes of every company with
        /// that same profile, including the given company itself.
        /// </summary>
        private static List<int> GrupoFiliais(int filial)
        {
            List<int> filiais = new List<int>();
            try
            {
                string sql;
                string perfil = EvneNex.DB.DBHelper.LerNome("empresa", string.Format("emp_codigo = {0}", filial), "emp_perfilfigura", "N", "", "", null);
                sql = @"select emp_codigo from empresa where emp_perfilfigura = " + perfil;
                using (var conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                    using (IDataReader dr = DBHelper.RecuperaReader(sql, conn, -1, CommandBehavior.Default))
                        while (dr.Read())
                        {
                            filiais.Add(dr.GetInt16(dr.GetOrdinal("emp_codigo")));
                        }
                return filiais;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Deletes rows older than the retention period from the NFe, NFCe and third-party NFe send
        /// logs. The period comes from the dias column, and "0" or a non-integer falls back to 60.
        /// With dias = 30, rows whose send date is more than 30 days before today are removed.
        /// </summary>
        private void Manutencao_Logs_MixFiscal()
        {
            try
            {
                var dias = EvneNex.DB.DBHelper.LerNome("integracaomixfiscal", "id > 0", "dias", "N");
                int diasValor;
                if (dias == "0" || !int.TryParse(dias, out diasValor))
                    dias = "60";
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("delete from mxf_envio_xml_nfe where date(dataenvio) < date((now() - interval " + dias + " day))");
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("delete from mxf_envio_xml_nfce where date(dataenvio) < date((now() - interval " + dias + " day))");
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("delete from mxf_envio_xml_nfe_terc where date(dataenvio) < date((now() - interval " + dias + " day))");
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Returns the day after the latest date recorded for the branch in mxf_envio_xml, or
        /// yesterday when the branch has no record, so a new branch first sends only yesterday's
        /// documents. Errors are logged with the method name and rethrown.
        /// </summary>
        private static DateTime RecuperaUltimoEnvio(int filial)
        {
            string sql;
            try
            {
                DateTime ultEnvio = Helper.DataSistema();
                ultEnvio = ultEnvio.Date;
                ultEnvio = ultEnvio.AddDays(-1);
                sql = string.Format("select max(date(data)) as ultima from mxf_envio_xml where es1_empresa = {0}", filial);
                using (var conn = DBHelper.ConexaoBD(DBHelper.BancoConexao.velrivel))
                    using (IDataReader dr = DBHelper.RecuperaReader(sql, conn, -1, CommandBehavior.Default))
                        if (dr.Read() && !dr.IsDBNull(dr.GetOrdinal("ultima")))
                        {
                            ultEnvio = dr.GetDateTime(dr.GetOrdinal("ultima"));
                            ultEnvio = ultEnvio.AddDays(1);
                        }
                return ultEnvio;
            }
            catch (Exception ex)
            {
                EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodInfo.GetCurrentMethod());
                throw;
            }
        }
    }
}
