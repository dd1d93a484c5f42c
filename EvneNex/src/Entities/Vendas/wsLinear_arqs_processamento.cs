/*
 * Holds processing status fields next to a list of wsLinear_arqs. LocalizarPorQuery runs the query
 * through wsLinear_arqs, replaces the wsArqs field with the result and returns that same list.
 */
using System.Collections.Generic;

namespace EvneNex.Entities.Vendas
{
    public class wsLinear_arqs_processamento
    {
        public int StatusProcessamento { get; set; }
        public EvneNex.Model.TipoProcessamento TipoProcessamento { get; set; }  
        public string SituacaoProcessamento { get; set; } 

        public List<wsLinear_arqs> wsArqs = new List<wsLinear_arqs>();

        public List<wsLinear_arqs> LocalizarPorQuery(string query)
        {
            wsArqs = wsLinear_arqs.LocalizarPorQuery(query);
            return wsArqs;
        }
    }
}
