using MideZo.Models.Geral;
using EvneNex.Interface;
using EvneNex.Interface.ConcentradorNet;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace EvneNex.Controller.ConcentradorNet
{
    public class DistribuicaoCargaController : IDistribuicaoCargaController
    {
        #region Variáveis privadas.

        readonly IDalController _dalController;
        readonly IDBHelperController _helperController;
        
        #endregion

        #region Construtores

        /// <summary>
        /// Construtor vazio padrão da aplicação, injetando as dependências cadastradas 
        /// na aplicação.
        /// </summary>
        public DistribuicaoCargaController()
        {
            _dalController = ServiceInjector.RecuperaServico<IDalController>();
            _helperController = ServiceInjector.RecuperaServico<IDBHelperController>();
        }

        #endregion

        #region Método publicos.

        /// <summary>
        /// Método que recupera toda a configuração de envio de carga.
        /// </summary>
        /// <returns>Retorna uma lista do tipo MCargaCentralizada com as informações de configuração.</returns>
        public List<MCargaCentralizada> RecuperaConfiguracaoCargas(string criterioQuery = "")
        {
            return _dalController.RecuperaListaAsync<MCargaCentralizada>("diretorios_carga_centraliza", criterioQuery).Result;
        }

        private string DataHoraNow()
        {
            return string.Format("'{0:yyyy-MM-dd HH:mm:ss}'", DateTime.Now);
        }

        public List<MCargaPDV> RecuperaCargasPendentes(string empresas, string tipoCargas = null)
        {
            var sb = new StringBuilder("data_hora_carga <= " + DataHoraNow() + " and emp_codigo in(" + empresas + ") ");
            sb.Append(string.Format("and status = {0} ", (int)enumCargaPdvStatus.PENDENTE));
            if (!string.IsNullOrEmpty(tipoCargas))
                sb.Append("and tipo_carga in(" + tipoCargas + ") ");

            sb.Append("and not arquivo is null and arquivo_hash <> '' ");
            sb.Append("order by data_hora_cadastro,emp_codigo");
            return _dalController.RecuperaListaAsync<MCargaPDV>("carga_pdv", sb.ToString()).Result;
        }

        /// <summary>
        /// Registra uma ocirrência de erro na base de dados
        /// </summary>
        /// <param name="id">Controle da carga na carga_pdv</param>
        /// <param name="mensagemErro">Observações do erro de envio de carga</param>
        /// <returns></returns>
        public bool RegistrarFalha(long id, string mensagemErro)
        {
            var update = string.Format("update carga_pdv set status = {0}, mensagem = '{1}' where controle = {2} ",
                (int)enumCargaPdvStatus.ERRO, _helperController.TrataCaracteresEspeciaisBD(mensagemErro ?? string.Empty), id);
            return _helperController.ExecutaInstrucaoSQL(update).ExecutadocomExito;
        }

        /// <summary>
        /// Registra que a carga foi executada com sucesso
        /// </summary>
        /// <param name="id">Id da carga</param>
        /// <returns></returns>
        public bool RegistrarExecucao(long id, int status)
        {
            var update = string.Format("update carga_pdv set status = {0}, arquivo = null where controle = {1} ", status, id);
            return _helperController.ExecutaInstrucaoSQL(update).ExecutadocomExito;
        }

        public bool AtualizaProcessamento(int codigoEmpresa)
        {
            var sb = new StringBuilder("replace into carga_pdv_concentradores (emp_codigo, data_hora_ultimo_processamento) ");
            sb.Append(string.Format(" values ({0},{1})", codigoEmpresa, DataHoraNow()));

            return _helperController.ExecutaInstrucaoSQL(sb.ToString()).ExecutadocomExito;
        }
        #endregion

        #region Enuns

        /// <summary>
        /// Status da carga.
        /// PENDENTE - Em 'Andamento'
        /// EXECUTADA - CONCLUÍDA: carga transmitida e processada em todas as maquinas destino
        /// CANCELADA
        /// ERRO
        /// FINALIZADA
        /// </summary>
        private enum enumCargaPdvStatus
        {
            PENDENTE = 1,
            EXECUTADA = 2,
            CANCELADA = 3,
            ERRO = 4,
            FINALIZADA = 5
        }


        /// <summary>
        /// Itens que o concentrador aceita.
        /// </summary>
        private enum enumTipoCargas
        {
            PRODUTO_TOTAL = 1,
            PRODUTO_ALTERADO = 2,
            FINALIZADORA = 3,
            OPERADOR = 4,
            CLIENTE = 5,
            PROMOCAO = 6,
            BALANCA = 7,
            TERMINAL_CONSULTA = 8,
            PDV_ATUALIZACAO = 9,
            PDV_LOGO = 10,
            CERTIFICADO = 11,
            PLANOS = 12,
            ETIQUETA_OPTICON = 13
        }

        #endregion
    }
}
