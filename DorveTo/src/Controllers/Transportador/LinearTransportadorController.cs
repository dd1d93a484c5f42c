/*
 * Reads, saves, starts and stops the transport service configuration through GET and POST routes
 * under api/LinearTransportador. A static flag records that settings were saved after the last
 * start: saving sets it, Iniciar clears it, and clients read it through ReinicializacaoNecessaria.
 * Reiniciar calls Encerrar and then Iniciar, which reloads the configuration so the saved settings
 * take effect.
 */
using RenveLio.Entities;
using System.Net.Http;
using System.Web.Http;
using DorveTo.Controllers.Seguranca;
using DorveTo.Services.Transportador;
using EvneNex.Model;

namespace DorveTo.Controllers.Transportador
{
    [RoutePrefix("api/LinearTransportador")]
    public class LinearTransportadorController : LogServidorController
    {
        /// <summary>
        /// Static because a new controller instance serves each request, so the flag must outlive
        /// the instance; it starts as false.
        /// </summary>
        private static bool _reinicializacaoNecessaria;

        [HttpGet]
        [Route("Configuracoes")]
        public ConfiguracaoTransportador Configuracaoes()
        {
            return ConfiguradorTransportador.CarregarConfiguracoes();
        }

        [HttpGet]
        [Route("ReinicializacaoNecessaria")]
        public bool ReinicializacaoNecessaria()
        {
            return _reinicializacaoNecessaria;
        }

        [HttpPost]
        [Route("SalvarConfiguracoes")]
        public bool SalvarConfiguracoes([FromBody] ConfiguracaoTransportador config)
        {
            bool retorno = ConfiguradorTransportador.SalvarConfiguracoes(config);
            // Set only after a successful save, so a failed save does not ask for a restart.
            if (retorno) _reinicializacaoNecessaria = true;
            return retorno;
        }

        [HttpGet]
        [Route("Iniciar")]
        public bool Iniciar()
        {
            LinearTransportadorService.Startar(ConfiguradorTransportador.CarregarConfiguracoes());
            _reinicializacaoNecessaria = false;

            return true;
        }

        [HttpGet]
        [Route("Encerrar")]
        public bool Encerrar()
        {
            LinearTransportadorService.Encerrar();

            return true;
        }

        [HttpGet]
        [Route("Reiniciar")]
        public bool Reiniciar()
        { 
            Encerrar();

            Iniciar();

            return true;
        }

    }

}
