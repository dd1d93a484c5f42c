/*
 * Tracks WMS Quebec integration progress in table quebec_status_integracao, one row per
 * TipoAtividade value. RegistrarAtividade marks a step's row as executed, and ReiniciarStatus
 * clears every row. Both pass errors to TrataErro.Excecao without rethrowing, so callers carry on.
 */
using LinearMonitorCommons.Model;
using System;
namespace MideZo.Model.WmsQuebec
{
    public class StatusIntegracao : BaseModel
    {
        public static void RegistrarAtividade(TipoAtividade tipoAtividade)
        {
            try
            {
                ExecutaQuery(string.Format("update quebec_status_integracao set executado = 1 where id = {0}", (int)tipoAtividade));
            }
            catch (Exception ex)
            {
                LinearMonitorCommons.TrataErro.Excecao(ex);
            }
        }

        public static void ReiniciarStatus()
        {
            try
            {
                ExecutaQuery("update quebec_status_integracao set executado = 0, entidade_atual = ''");
            }
            catch (Exception ex)
            {
                LinearMonitorCommons.TrataErro.Excecao(ex);
            }
        }

        /// <summary>
        /// The values are the row ids, so enviadoQuebec updates row 4.
        /// </summary>
        public enum TipoAtividade { inicio = 1, selecionandoIntegracao = 2, linearWmsQuebecServicesDll = 3, enviadoQuebec = 4, importadoBancoDados = 5, atualizadoFila = 6, concluido = 7 }
    }
}
