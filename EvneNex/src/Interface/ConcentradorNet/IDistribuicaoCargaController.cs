/*
 * Declares the centralized load distribution contract: reading configurations and pending PDV
 * loads, and recording each run's outcome by id.
 */
using MideZo.Models.Geral;
using System.Collections.Generic;

namespace EvneNex.Interface.ConcentradorNet
{
    /// <summary>
    /// Interface para o controller de distribuição de carga centralizada
    /// </summary>
    public interface IDistribuicaoCargaController
    {
        List<MCargaCentralizada> RecuperaConfiguracaoCargas(string criterioQuery = "");
        /// <summary>
        /// empresas is a single string, and tipoCargas may be left null.
        /// </summary>
        List<MCargaPDV> RecuperaCargasPendentes(string empresas, string tipoCargas = null);
        bool RegistrarFalha(long id, string mensagemErro);
        bool RegistrarExecucao(long id, int status);
        bool AtualizaProcessamento(int codigoEmpresa);
    }
}
