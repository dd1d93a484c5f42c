/*
 * Declares a field-to-value map; Add's kinds default to auto_ and isNormal, and Salvar returns
 * hExecucao.
 */
using EvneNex.Data;
using static EvneNex.Data.Map;

namespace EvneNex.Interface
{
    public interface IMapController
    {
        void Add(string nomeCampo_, object valor_, TipoDadoX tipodado_ = TipoDadoX.auto_, TipoKeyX tipoKey_ = TipoKeyX.isNormal);
        void Clear();
        hExecucao Salvar(string tabela_, string moduloAuditoria_ = null, string historicoAuditoria_ = null, System.Data.IDbConnection conexao_ = null);        
    }
}
