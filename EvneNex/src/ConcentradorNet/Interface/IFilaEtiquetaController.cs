using MideZo.Models.Geral;
using System.Collections.Generic;

namespace EvneNex.ConcentradorNet.Interface
{
    public interface IFilaEtiquetaController
    {
        /// <summary>
        /// Recuperar  fila de impressão da étiqueta
        /// </summary>
        /// <param name="criterioQuery">Parametros para a consulta dos dados</param>
        /// <returns></returns>
        List<MFilaEtiquetas> RecuperaFila(string criterioQuery);

        /// <summary>
        /// Takes no filter, unlike RecuperaFila.
        /// </summary>
        List<MEtiquetas> RecuperaListaEtiquetas();

        /// <summary>
        /// Recupera se a api está online ou ofline
        /// </summary>
        /// <param name="verificaStatusBanco_">"caso true irá utilizar o solicitaçãoApi ao invés de verificar diretamente no banco"</param>
        /// <returns></returns>
        bool RecuperaStatusApi(bool verificaStatusBanco_);
        /// <summary>
        /// ids_ is one string holding several ids; IImpressaoRelatorioController documents the same
        /// form as comma-separated.
        /// </summary>
        bool AtualizaImpresso(string ids_);
        bool DeleteRegistros(string ids_);
    }
}
