using Newtonsoft.Json;
using System.Collections.Generic;
using System.Web.Http;
using Swashbuckle.Swagger.Annotations;
using System.Net;
using System.Net.Http;
using DorveTo.Model.Responses;
using EvneNex.ConcentradorNet.Interface;
using MideZo.Models.ConcentradorNet;
using DorveTo.Controllers.Seguranca;
using EvneNex;
using EvneNex.Interface;

namespace DorveTo.Controllers.ConcentradorNet
{
    [RoutePrefix("api/integracaoarquivo")]
    public class IntegracaoArquivoController : LogServidorController
    {
        private readonly IIntegracaoArquivoController _integracaoArquivoController;
        private readonly IDBHelperController _helperController;
        private readonly IDalController _dalController;

        public IntegracaoArquivoController()
        {
            _integracaoArquivoController = ServiceInjector.RecuperaServico<IIntegracaoArquivoController>();
            _helperController = ServiceInjector.RecuperaServico<IDBHelperController>();
            _dalController = ServiceInjector.RecuperaServico<IDalController>();
        }

        /// <summary>
        /// Lista de integração arquivos.
        /// </summary>
        /// <param name="criterioQuery">Argumentos Wheres da consulta</param>
        /// <returns>Lista de integração arquivos.</returns>
        [HttpGet]
        [Route("getList/{criterioQuery}")]
        [SwaggerResponse(HttpStatusCode.OK, "Lista de integração arquivos.", typeof(IList<MIntegracaoArquivo>))]
        public HttpResponseMessage GetList(string criterioQuery = null)
        {
            var listaResponse = _integracaoArquivoController.RecuperaListaIntegracaoArquivos(criterioQuery);
            return PrepararResult(() => listaResponse);
        }

        /// <summary>
        /// Lista de diretorios da integracao arquivos.
        /// </summary>
        /// <param name="filial">Argumentos Wheres da consulta</param>
        /// <returns>Lista de diretorios da integracao arquivos.</returns>
        [HttpGet]
        [Route("getListDiretorios/{filial}")]
        [SwaggerResponse(HttpStatusCode.OK, "Lista de diretorios da integracao arquivos.", typeof(IList<MIntegracaoArquivoDiretorio>))]
        public HttpResponseMessage GetListDiretorios(int filial)
        {
            return PrepararResult(() => _integracaoArquivoController.RecuperaListaIntegracaoDiretorios(filial));
        }

        /// <summary>
        /// Lista de arquivos de recepção.
        /// </summary>
        /// <param name="filial">Filial</param> 
        /// <param name="idIntegracao">Id Integracao</param> 
        /// <returns>Lista de Arquivos de Recepção.</returns>
        [HttpGet]
        [Route("getListArquivosRecepcao/{filial}/{idIntegracao}")]
        [SwaggerResponse(HttpStatusCode.OK, "Lista de arquivos para recepção", typeof(IList<MIntegracaoArquivoItem>))]
        public HttpResponseMessage GetListArquivosRecepcao(int filial, int idIntegracao)
        {
            return PrepararResult(() => _integracaoArquivoController.AdicionarArquivosTransmissaoparaApi(filial, idIntegracao));
        }

        /// <summary>
        /// Cadastra registros na integracao_arquivos.
        /// </summary>
        /// <returns>Registro cadastrado com o Id atribuído.</returns>
        [HttpPost]
        [Route("save")]
        [SwaggerResponse(HttpStatusCode.OK, "Cadastra registros na integracao_arquivos.", typeof(bool))]
        public HttpResponseMessage Save()
        {
            var json = Request.Content.ReadAsStringAsync().Result;
            var modelo = JsonConvert.DeserializeObject<MIntegracaoArquivo>(json);
            modelo.Id = _integracaoArquivoController.Salvar(modelo).Id;
            return PrepararResult(() => modelo);
        }

        /// <summary>
        /// Exclui os dados da integracao
        /// </summary>
        /// <param name="id">id de integração</param>
        /// <returns></returns>
        [HttpDelete]
        [Route("delete/{id}")]
        [SwaggerResponse(HttpStatusCode.OK, "Exclui os dados da integracao.", typeof(bool))]
        public HttpResponseMessage Delete(long id)
        {
            return PrepararResult(() => _integracaoArquivoController.Excluir(id));
        }


        /// <summary>
        /// Verifica se é possível excluir o registro
        /// </summary>
        /// <param name="id">id da integração</param>
        /// <returns></returns>
        [HttpGet]
        [Route("validaExclusao/{id}")]
        [SwaggerResponse(HttpStatusCode.OK, "Consulta se pode excluir registro.", typeof(bool))]
        public HttpResponseMessage ValidaExclusao(int id)
        {
            return PrepararResult(() => _integracaoArquivoController.ValidaExclusao(id));
        }


        /// <summary>
        /// Move os arquivos da pasta transmissao do servidor para pasta enviados.
        /// </summary>
        /// <returns>true para sucesso ou false para falha.</returns>
        [HttpPost]
        [Route("moveArquivosServidor")]
        [SwaggerResponse(HttpStatusCode.OK, "Move os arquivos da pasta transmissao do servidor para pasta enviados.", typeof(bool))]
        public HttpResponseMessage MoveArquivosTransmissaoServidor()
        {
            var json = Request.Content.ReadAsStringAsync().Result;
            IList<MIntegracaoArquivoItem> listaArquivos = JsonConvert.DeserializeObject<IList<MIntegracaoArquivoItem>>(json);
            return PrepararResult(() => _integracaoArquivoController.MoverArquivosTransmissaoServidor(listaArquivos));
        }

        /// <summary>
        /// Cadastra registros na integracao_arquivos_itens e faz a transmissao dos mesmos.
        /// </summary>
        /// <returns>Lista dos itens de arquivo salvos.</returns>
        [HttpPost]
        [Route("salvaeTransmiteItem/{filial}")]
        [SwaggerResponse(HttpStatusCode.OK, "Cadastra registros na integracao_arquivos_itens e faz a transmissao dos mesmos.", typeof(bool))]
        public HttpResponseMessage SalvaeTransmiteItem(int filial)
        {
            var json = Request.Content.ReadAsStringAsync().Result;
            IList<MIntegracaoArquivoItem> listaArquivos = JsonConvert.DeserializeObject<IList<MIntegracaoArquivoItem>>(json);
            return PrepararResult(() => _integracaoArquivoController.SalvaArquivosnoServidor(filial, listaArquivos));
        }

        /// <summary>
        /// Recupera lista dos itens de arquivo.
        /// </summary>
        /// <param name="criterioQuery">Argumentos Wheres da consulta</param>
        /// <returns>Lista dos itens de arquivo.</returns>
        [HttpGet]
        [Route("getArquivosItens/{criterioQuery}")]
        [SwaggerResponse(HttpStatusCode.OK, "Recupera lista dos itens de arquivo.", typeof(IList<MIntegracaoArquivoItem>))]
        public HttpResponseMessage GetArquivosItens(string criterioQuery)
        {
            return PrepararResult(() => _integracaoArquivoController.RecuperaListaIntegracaoArquivosItens(criterioQuery));
        }

        /// <summary>
        /// Atualiza a tabela com os erros do processo.
        /// </summary>
        /// <param name="tipoDiretorio">Status 0 para Recepcao e 1 para Envio.</param>
        /// <returns>true para sucesso ou false para falha.</returns>
        [HttpPost]
        [Route("atualizarStatusArquivos/{tipoDiretorio}")]
        [SwaggerResponse(HttpStatusCode.OK, "Atualiza a tabela com erros do processo.", typeof(bool))]
        public HttpResponseMessage AtualizaStatusArquivos(int tipoDiretorio)
        {
            EnumTipoDiretorio tipo = tipoDiretorio == 0 ? EnumTipoDiretorio.Recepcao : EnumTipoDiretorio.Transmissao;
            var json = Request.Content.ReadAsStringAsync().Result;
            IList<MIntegracaoArquivoItem> lista = JsonConvert.DeserializeObject<IList<MIntegracaoArquivoItem>>(json);
            return PrepararResult(() => _integracaoArquivoController.AtualizaStatusArquivos(lista, tipo));
        }


    }
}
