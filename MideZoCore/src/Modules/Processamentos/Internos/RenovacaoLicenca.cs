/*
 * A daily internal processing that renews licences for each MysqlControl returned by
 * LicencaSistema. For each one it fetches the customer's licence data from the web service. When a
 * licence is available, it posts a generated licence and stores it as Disponivel if the response
 * is not empty. When none is available and the current status is Disponivel, it stores a licence
 * built with a short day count as Indisponivel.
 */
using System;
using System.Collections.Generic;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using MideZo.Core.Model;
using MideZo.Core.Modules.Tarefas;

namespace MideZo.Core.Modules.Processamentos.Internos
{
	public sealed class RenovacaoLicenca : BaseProcessamento
    {
        /// <summary>
        /// Filled only during Processar and cleared in its finally block.
        /// </summary>
        private List<MysqlControl> _mysqlControls;

        public override int Id() => (int)Model.Processamento.Lista.RenovacaoLicenca;

        public override string Descricao() => "ALS - Interno Exemplo Software";

        public override LinearMonitorCommons.Model.GrupoProcessamento Grupo() => LinearMonitorCommons.Model.GrupoProcessamento.Interno;

        public override bool HealthCheck() => true;

        public override void OnConfigure()
        {
            base.OnConfigure();
            this.Habilitado = true;
            this.Continuo = false;
            this.Periodicidade = Periodicidade.Diaria;
            this.Configuravel = false;
            this.Intervalo = 0;
            this.IntervaloErro = 0;
            // The first run is scheduled for the next day, with the time set through
            // Helper.SetTime with 4, 0, 0.
            this.PrevisaoExecucao = Helper.SetTime(DateTime.Now.AddDays(1), 4, 0, 0);
        }

        internal void VerificaLicenca(MysqlControl mysqlControl)
        {
            try
            {
                BeltaroOSCliente cliLicenca = BeltaroOSCliente.LocalizarWebService(mysqlControl.Cnpj);
                if (cliLicenca.LicencaDisponivel)
                {
                    var autBeltaro = new BeltaroOSLicenca(cliLicenca, mysqlControl);
                    // An empty response from the licence post means nothing is stored for this
                    // control.
                    if (HttpRequest.Post(ApiURL.LicenseGenerateUri(),
                                         BaseModel.ToJson(autBeltaro)) != string.Empty)
                        mysqlControl.GravarNovaLicenca(autBeltaro, MysqlControl.StatusLincesaUso.Disponivel);
                }
                else
                {
                    // An unavailable licence is stored only while the current status is
                    // Disponivel, so a control already marked otherwise is left unchanged.
                    if (mysqlControl.License != MysqlControl.StatusLincesaUso.Disponivel.ToString()) return;
                    var autBeltaro = new BeltaroOSLicenca(cliLicenca, mysqlControl, RecuperaDiasLicencaClienteBloqueado());
                    mysqlControl.GravarNovaLicenca(autBeltaro, MysqlControl.StatusLincesaUso.Indisponivel);
                }
            }
            catch (Exception ex)
            {
                // Exceptions whose message contains "500" anywhere are discarded, so that control
                // is skipped; any other exception propagates and stops Processar before the
                // remaining controls.
                if(!ex.Message.Contains("500"))
                    throw;
            }
        }

        private static int RecuperaDiasLicencaClienteBloqueado()
        {
            try
            {
                var dataAtual = Helper.DataSistema();
                // The day comes from Helper.DataSistema: Sunday gives 3, Wednesday through
                // Saturday give 4, and Monday or Tuesday give 2, so a Friday gives 4 days.
                switch (dataAtual.DayOfWeek)
                {
                    case DayOfWeek.Sunday:
                        return 3;
                    case DayOfWeek.Wednesday:
                    case DayOfWeek.Thursday:
                    case DayOfWeek.Friday:
                    case DayOfWeek.Saturday:
                        return 4;
                    default:
                        return 2;
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        public override bool Processar()
        {
            try
            {
                _mysqlControls = MysqlControl.LicencaSistema();
                foreach (MysqlControl mysqlControl in _mysqlControls)
                {
                    VerificaLicenca(mysqlControl);
                }

                // Returns true only when every control was checked without an exception
                // propagating out of VerificaLicenca.
                return true;
            }
            catch
            {
                throw;
            }
            finally
            {
                _mysqlControls = null;
            }
        }
    }
}
