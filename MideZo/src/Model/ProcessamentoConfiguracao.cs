using MideZo.Core.Model;
using System;

namespace MideZo.Model
{
    /// <summary>
    /// Scheduling settings for one processing job. VersaoDorvaTro is nullable, so a job may carry
    /// no version.
    /// </summary>
    class ProcessamentoConfiguracao
    {
        public Periodicidade Periodicidade { get; set; }
        public bool Configuravel { get; set; }
        public bool Habilitado { get; set; }
        public bool Continuo { get; set; }
        public bool DependenciaDorvaTro { get; set; }
        public int? VersaoDorvaTro { get; set; }
        public int Intervalo { get; set; }
        public int IntervaloErro { get; set; }
        public DateTime PrevisaoExecucao { get; set; }
    }
}
