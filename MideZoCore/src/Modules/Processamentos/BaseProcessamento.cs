using MideZo.Core.Model;
using LinearMonitorCommons.Model;
using System;
using System.IO;

namespace MideZo.Core.Modules.Processamentos {
    /// <summary>
    /// Base for scheduled processings. Subclasses supply the id, description, group and Processar.
    /// The remaining members have defaults that can be overridden.
    /// </summary>
    public abstract class BaseProcessamento {
        public abstract int Id();
        public abstract string Descricao();
        public abstract LinearMonitorCommons.Model.GrupoProcessamento Grupo();

        // Define o período	do processamento (hora, dia, mês..).
        public Periodicidade Periodicidade { get; set; }

        // Define se o processamento pode ter seus intervalos alterados por outras modulos.
        public bool Configuravel { get; set; }

        // Define se o processamento esta habilitado
        public bool Habilitado { get; set; }

        // Indica que o processamento deve ser reprocessado quando terminar o ciclo.
        public bool Continuo { get; set; }

        // Se esta com True, processamento so executara caso o DorvaTro esteja rodando
        public bool DependenciaDorvaTro { get; set; }

        // Indica a versao do DorvaTro exigida para que o processamento seja executado.
        public int? VersaoDorvaTro { get; set; }

        // Intervalo do processamento
        public int Intervalo { get; set; }

        // Intervalo em caso de erro
        public int IntervaloErro { get; set; }

        public DateTime PrevisaoExecucao { get; set; }

        /// <summary>
        /// Defaults: disabled, not continuous, no DorvaTro dependency, configurable, due now, and
        /// both intervals 900.
        /// </summary>
        public virtual void OnConfigure() {
            this.Habilitado = false;
            this.Continuo = false;
            this.DependenciaDorvaTro = false;
            this.Periodicidade = Periodicidade.Segundos;
            this.Configuravel = true;

            this.PrevisaoExecucao = DateTime.Now;
            VersaoDorvaTro = null;
            Intervalo = 900;
            IntervaloErro = 900;
        }

        /// <summary>
        /// Processar's bool result is ignored, so only an exception is recorded as a failure. When
        /// another run holds the pid file, Pid.Path throws, Processar is skipped and a failure is
        /// recorded.
        /// </summary>
        public virtual void Executar(Processamento processamento) {
            Exception processamentoException = null;
            try {
                // Precisa iniciar o processo antes de definir o aquivo como Delete On Close e dar um Dispose
                using (File.Create(Pid.Path(GetType().Name.ToLower()), 1, FileOptions.DeleteOnClose)) {
                    Processar();
                }
            }
            catch (Exception exception) {
                processamentoException = exception;
            }
            finally {
                if (processamentoException == null)
                    processamento.Atualiza();
                else
                    processamento.RegistraFalha(processamentoException);
            }
        }

        public abstract bool Processar();

        public virtual bool Liberado() {
            return true;
        }

        public virtual bool HealthCheck() {
            return false;
        }

        public virtual bool ExecutaEmParalelo() {
            return true;
        }
    }
}
