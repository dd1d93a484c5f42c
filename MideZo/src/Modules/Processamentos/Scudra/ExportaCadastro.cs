/*
 * Job that pushes pending catalogue data to the remote service once a token configuration exists.
 * It first integrates every product listed as not yet sent and then walks the pending entity
 * queue. Each entity is removed when its response reports success and otherwise keeps the response
 * as an error. If no configuration exists, it throws an alert.
 */
#region Usings
using MideZo.Core.Modules.Processamentos;
using MideZo.Model;
using MideZo.Model.Scudra;
using MideZo.Model.Scudra.Autenticacao;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using Core = MideZo.Core;
#endregion

namespace MideZo.Modules.Processamentos.Scudra
{
    public sealed class ExportaCadastro : BaseProcessamento
    {
        #region Methods

        public override int Id()
        {
            return 59;
        }
        public override string Descricao()
        {
            return "Integração de Cadastros - Scudra";
        }
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Scudra;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();
            Habilitado = false;
            Continuo = false;
            Periodicidade = Core.Model.Periodicidade.Segundos;
            Configuravel = true;
            // Read in seconds, 900 is fifteen minutes between runs.
            Intervalo = 900;
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now.AddDays(1);
        }

        public override bool Processar()
        {
            try
            {
                if (TokenBody.ExisteConfiguracao())
                {
                    // Products are handled before the entity queue, and the result of each
                    // product's Integrar is not checked here.
                    foreach (var fila in ProdutoNaoEnviadoScudra.Todos())
                    {
                        fila.Integrar();
                    }

                    foreach (var entidade in EntidadeIntegracao.TodasPendentes())
                    {
                        // The response's IsSuccessStatusCode decides whether the entity leaves the
                        // queue. On failure RegistrarErro receives the whole response, and the
                        // loop continues with the next entity.
                        var result = entidade.Integrar();
                        if (result.IsSuccessStatusCode)
                            entidade.ExcluirDaFila();
                        else
                            entidade.RegistrarErro(result);
                    }
                }
                else
                {
                    throw new MonitorException(
                        "{\"mensagem\": \"Dados para login na integração com a SCUDRA não configurados.\"}",
                        MonitorExceptionEnum.Types.Alerta, Util.NumeroErroDadosIntegracaoDesconfigurado);
                }
            }
            catch (Exception)
            {
                // The rethrow keeps the stack. Processar either returns true or throws.
                throw;
            }
            return true;
        }

        #endregion
    }
}
