using System;
using EvneNex.Entities.Validacoes.Restricoes;
using System.Collections.Generic;
using System.Linq;
using GalnoNor.Metodos;
using EvneNex;
using EvneNex.Model;
using EvneNex.Services;

namespace DorveTo.Model.Validacao
{
    /// <summary>
    /// Classe com a função de retornar se o codigo de retorno da Sefaz esta liberado ou bloqueado.
    /// </summary>
    public class ValidaRestricoesNFCe
    {
        /// <summary>
        /// Filled once in the constructor. Rules changed after that are not seen by an existing
        /// instance.
        /// </summary>
        List<RestricoesRetornos> listaRestricoes = new List<RestricoesRetornos>();
        /// <summary>
        /// Preenche a lista de retornos.
        /// </summary>
        public ValidaRestricoesNFCe()
        {
            CarregarListaRetornos();

        }

        /// <summary>
        /// Função que preenche a lista de retornos.
        /// </summary>
        private void CarregarListaRetornos()
        {
            listaRestricoes = RestricoesRetornos.Todos(0);
        }

        /// <summary>  
        /// Valida o retorno de uma nota se ele é bloqueado ou não na lista de retornos.  
        /// </summary>  
        /// <param name="codigoEmpresa_">  
        /// Empresa da nota que precisa ser validada.  
        /// </param>  
        /// <param name="codigoRetorno_">  
        /// Código de retorno da nota que precisa ser validada.  
        /// </param>  
        /// <returns>  
        /// Retorna o objeto Restricoes com a descrição do retorno e se esta bloqueado ou não.  
        /// </returns>  
        public Restricoes ValidarRetorno(Int32 codigoEmpresa_, Int32 codigoRetorno_)
        {
            try
            {
                // Only the first rule with a matching code is used, and later duplicates are
                // ignored. The company takes no part in the lookup and is only copied into the
                // result.
                var retorno = listaRestricoes.Where(m => m.CodeBlock.Equals(codigoRetorno_)).FirstOrDefault();

                // Null means the code has no rule. A failed lookup also returns null below, so
                // callers cannot tell the two cases apart.
                if (retorno == null)
                    return null;

                // A new object stamped with the current local time is returned, so the cached list
                // entry itself is never handed out.
                Restricoes resp = new Restricoes()
                {
                    Empresa = codigoEmpresa_
                    ,
                    CodeBlock = retorno.CodeBlock
                    ,
                    DataHora = DateTime.Now
                    ,
                    DescriptionBlock = retorno.DescriptionBlock
                    ,
                    Block = retorno.Block
                    ,
                    DaysWarning = retorno.DaysWarning
                };

                return resp;
            }
            catch (Exception ex) {
                Util.CriarLog("Falha ao validar: " + ex.Message + " / " + ex.StackTrace, this.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name);

                return null;
            }
        }

    }
}
