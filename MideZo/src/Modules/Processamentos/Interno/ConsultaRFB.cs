/*
 * Scheduled internal job, disabled by default and not run in parallel. Once enabled, it runs every
 * 3660 seconds, with the first run one hour after configuration. Each run reads the empresa of
 * every parametro row where NF_E_CONSULTA_RFB_AUTOMATICA is set to '1'. For each such company, it
 * loads a type from an assembly under the repository path and drives it through late-bound dynamic
 * calls. Those calls set the database parameters, select the company's certificate and run the NFe
 * and CTe recipient queries. The first exception ends the whole run, so companies later in the
 * reader are not processed.
 */
using System;
using MideZo.Core.Modules.Processamentos;
using EvneNex.DB;
using EvneNex;
using LinearMonitorCommons.Model;

namespace MideZo.Modules.Processamentos.Interno
{
    public sealed class ConsultaRFB : BaseProcessamento
    {
        public override int Id()
        {
            return 105;
        }

        public override string Descricao()
        {
            return "Consulta RFB NFe/CTe - Interno Linear Sistema";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Interno;
        }

        /// <summary>
        /// Returning false keeps this job out of parallel execution.
        /// </summary>
        public override bool ExecutaEmParalelo()
        {
            return false;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = false;
            Continuo = false;
            Periodicidade = Core.Model.Periodicidade.Segundos;
            Configuravel = true;
            Intervalo = 3660;       // 61 minutos
            IntervaloErro = 0;
            // Delays the first run by an hour instead of starting at configuration time.
            PrevisaoExecucao = DateTime.Now.AddHours(1);
        }

        public override bool Processar()
        {
            return ConsultaAutomaticaRFB();
        }

        private static bool ConsultaAutomaticaRFB()
        {
            try
            {
                #region [ ConsultaAutomaticaRFB ]

                // Only parameters whose value is exactly '1' count; any other value leaves the
                // company out.
                string sSQL = @"select empresa from parametro 
                    where pr_chave = 'NF_E_CONSULTA_RFB_AUTOMATICA' and pr_valor = '1'";
                using (System.Data.IDbConnection conexao = DBHelper.ConexaoBD())
                {
                    using (System.Data.IDataReader reader = DBHelper.RecuperaReader(sSQL, conexao))
                    {
                        while (reader.Read())
                        {
                            int iEmpresa = reader.GetInt32(reader.GetOrdinal("empresa"));
                            try
                            {
                                dynamic objNFe = new object();
                                lock (objNFe)
                                {
                                    // A fresh instance is loaded for every company. Because the
                                    // variable is dynamic, the method calls below are bound at run
                                    // time, and a missing member fails with a
                                    // RuntimeBinderException.
                                    objNFe = DBHelper.RecuperaAssembly(VelriVelIni.CaminhoRepositorio() + @"LinearNet\NFeLinear.dll", "NFeLinear.Funcao");
                                    // The database settings come from Repositorio.Ini and are
                                    // passed in before any company-specific call.
                                    objNFe.DefineParametrosBD(Repositorio.Ini.Servidor, Repositorio.Ini.NomeBanco, Repositorio.Ini.PortaBanco);
                                    // The certificate for the current company is selected before
                                    // both recipient queries for that company.
                                    objNFe.SelecionaCertificado(iEmpresa);
                                    objNFe.NFeConsultaDestinatarioAutomatica(iEmpresa);
                                    objNFe.CTeConsultaDestinatarioAutomatica(iEmpresa);
                                    objNFe.Dispose();
                                }
                            }
                            catch (Exception)
                            {
                                // Rethrowing here stops the reader loop, so one failing company
                                // ends processing for all the companies that follow.
                                throw;
                            }
                        }
                    }
                }

                #endregion [ ConsultaAutomaticaRFB ]
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }

    }

}
