/*
 * Job that exports pending "central" queue entries when a central configuration exists. Each
 * entry's JSON is deserialized into a CentralNegocios, which loads its associates and then its
 * items from the entry before integrating. On a SerializationException the failing entry's id is
 * logged against the table name and the whole pass starts over. Other exceptions propagate to the
 * caller.
 */
#region Usings
using MideZo.Model.SGWeb.Central;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Runtime.Serialization;
#endregion

namespace MideZo.Modules.Processamentos.SGWeb.Central
{
    public sealed class ExportarDadosCentralNegocios : Core.Modules.Processamentos.BaseProcessamento
    {
        #region Methods
        /// <summary>
        /// This table name is passed to Erro so that serialization failures are logged against the
        /// entry id.
        /// </summary>
        private const string NOME_TABELA = "centralnegocios_sgweb";
        public override int Id()
        {
            return 52;
        }
        public override string Descricao()
        {
            return "Integração Central de Negócios";
        }
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.SGWeb;
        }
        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = false;
            Continuo = false;
            Periodicidade = Core.Model.Periodicidade.Segundos;
            Configuravel = true;
            Intervalo = 20;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now.AddDays(1);
            DependenciaDorvaTro = true;
            VersaoDorvaTro = 180900;
        }

        public override bool Processar()
        {
            // id always holds the id of the entry being processed, so the SerializationException
            // handler can log the right one. It stays 0 if the failure happens before the first
            // entry is read.
            long id = 0;
            try
            {
                if (CentralNegocios.ExisteConfiguracao())
                {
                    var central = new CentralNegocios();

                    foreach (var fila in FilaSGWeb.IntegracoesPendentes("central"))
                    {
                        id = fila.Id;
                        var centralFila = fila.Json.DeserializeJSon<CentralNegocios>();

                        // The loading order runs associates, then items, then Integrar, so
                        // Integrar sees an object already filled from the same queue entry.
                        centralFila.CarregarAssociados(fila);
                        centralFila.CarregarItens(fila);
                        centralFila.Integrar(fila);

                    }
                    
                }
                else
                {
                    throw new MonitorException(
                    "{\"mensagem\": \"Dados para login na integração com o ErpLinear não configurados.\"}",
                    MonitorExceptionEnum.Types.Alerta, Util.NumeroErroDadosIntegracaoDesconfigurado);
                }

            }
            catch (SerializationException e)
            {
                // The error is logged with the last id taken from the loop.
                new Model.SGWeb.Erro(NOME_TABELA).Registrar(id, e);
                // The recursive call restarts from the beginning of the pending queue. Its return
                // value is discarded, and this call still returns true.
                Processar();
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }

        #endregion
    }
}
