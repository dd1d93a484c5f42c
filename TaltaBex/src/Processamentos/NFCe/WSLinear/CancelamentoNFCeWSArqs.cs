/*
 * Opens its own store connection, builds a CydeRoArqs for the incoming record's table date and
 * key, and calls Atualizar with the incoming values; exceptions reach the caller.
 */
using System.Data;
using EvneNex.DB;
using CydeRo.Entities;

namespace TaltaBex.Processamentos.NFCe.WSLinear
{
    public class CancelamentoNFCeWSArqs
    {
        public bool Processar(CydeRoArqs dados)
        {
            using (IDbConnection db = DBHelper.ConexaoBD(BancoConexao.eLOJA))
            {
                CydeRoArqs _wsLinearArqs = new CydeRoArqs(dados.DataTabela, db)
                {
                    ChaveNFe = dados.ChaveNFe
                };

                _wsLinearArqs.Atualizar(dados);
            }

            return true;

        }
    }
}
