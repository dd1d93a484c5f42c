/*
 * Runs the IntegracaoDsCartaz integration as a scheduled job every minute. Executar loads the
 * integration records into _cadastrosIntegracao, and Processar passes them with the enum value to
 * IntegracaoCartazService. Processar relies on the list that Executar stored, so it must follow a
 * successful load.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using MideZo.Core.Modules.Processamentos;
using MideZo.Core.Model;
using MideZo.Interfaces.IntegracaoCartaz.IntegracaoDS;
using MideZo.Model;
using MideZo.Services.IntegracaoCartaz;
using LinearMonitorCommons.Model;

namespace MideZo.Modules.Processamentos.IntegracaoCartaz
{
    public sealed class IntegracaoCartaz : BaseProcessamento
    {
        #region Atributos

        private readonly IIntegracaoCartazService _integracaoCartazService;

        //Cadastro da Integração do DS
        private List<Integracao> _cadastrosIntegracao = new List<Integracao>();

        #endregion

        #region Construtores

        public IntegracaoCartaz()
        {
            _integracaoCartazService = new IntegracaoCartazService();
        }

        #endregion

        #region Overrides

        public override int Id()
        {
            return 138;
        }

        /// <summary>
        /// The description text comes from the DescriptionAttribute on
        /// EnumIntegracao.IntegracaoDsCartaz. Without that attribute this returns null.
        /// </summary>
        public override string Descricao()
        {
            //Retorna o nome do projeto definido no Enum
            var attribute = typeof(EnumIntegracao).GetField(nameof(EnumIntegracao.IntegracaoDsCartaz)).GetCustomAttribute<DescriptionAttribute>();

            return attribute?.Description;
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Integracoes;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = false;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true;
            Intervalo = 60; // a cada 1 minuto
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now;
        }

        public override void Executar(Processamento processamento)
        {
            try
            {
                //Recupera os cadastros da Integração
                _cadastrosIntegracao = Integracao.RecuperaIntegracaoId(Integracao.IdIntegracao.IntegracaoDS, -1);

                // Fails the run when no integration row is registered, before any service call is
                // made.
                if (_cadastrosIntegracao == null || !_cadastrosIntegracao.Any())
                    throw new Exception($@"Não existe uma configuração da Integração DS cadastrada na tabela 'integracao'.");

                if (Processar())
                    processamento?.Atualiza();
            }
            catch (Exception ex)
            {
                processamento?.RegistraFalha(ex);
            }
        }

        public override bool Processar()
        {
            // The async service runs on the thread pool and is waited on synchronously. GetResult
            // rethrows its exception unwrapped, and that exception reaches Executar's catch.
            Task.Run(async () => await _integracaoCartazService.ProcessarIntegracaoCartazAsync(
                EnumIntegracao.IntegracaoDsCartaz,
                _cadastrosIntegracao))
            .GetAwaiter()
            .GetResult();
            // True whenever the service completes, so failures arrive only as exceptions.
            return true;
        }

        #endregion
    }
}
