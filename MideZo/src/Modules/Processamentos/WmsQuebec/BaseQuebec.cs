/*
 * Base for the WMS Quebec jobs, placing each one in the WmsQuebec group. Its Executar wraps the
 * subclass's Processar in a file-based lock and checks a parameter first. Atualiza is called when
 * Processar returns true. Any exception, including one from the lock or the parameter check, is
 * passed to RegistraFalha.
 */
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.IO;

namespace MideZo.Modules.Processamentos.WmsQuebec
{
    public abstract class BaseQuebec : BaseProcessamento
    {
        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.WmsQuebec;
        }

        public override void Executar(Core.Model.Processamento processamento)
        {
            try
            {
                // File.Create opens with FileShare.None, so while this handle is held, another
                // open of the same "wmsquebec" path fails with IOException and is recorded as a
                // failure. The file is deleted when the using block disposes it.
                using (File.Create(MideZo.Core.Pid.Path("wmsquebec", true), 1, FileOptions.DeleteOnClose))
                {
                    // Any value other than 1 throws, not only 0.
                    if (Helper.RecuperarParametro<int>("WMS_INTEGRACAO_EXTERNA") != 1)
                    {
                        throw new MonitorException("Parâmetro WMS_INTEGRACAO_EXTERNA igual a 0 (Zero)",
                                                   MonitorExceptionEnum.Types.Erro);
                    }

                    // Processar returning false skips Atualiza without recording a failure.
                    if (Processar())
                    {
                        processamento.Atualiza();
                    }
                }
            }
            catch (Exception erro)
            {
                processamento.RegistraFalha(erro);
            }
        }
    }
}
