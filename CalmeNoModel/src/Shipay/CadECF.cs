/*
 * Looks up the client id stored for a register (caixa) and branch in cadecf and fails with a
 * user-facing message when none is stored.
 */
using CalmeNo.Exceptions;
using CalmeNo.Exceptions.Shipay;
using RenveLio.Logging;
using CalmeNo.Logging.Shipay;
using System;
using static GalvaLia.Data.Data.DataBasePDV.DBHelper;

namespace CalmeNo.Model.Shipay
{
    class CadECF
    {
        public static String BuscarClientID(String caixa, int filial)
        {
            try
            {
                // Single quotes in caixa are doubled before it is placed in the filter; a result
                // of "0" is treated as not found.
                String client_id_shipay = LerNomePlu("cadecf", $"caixa = '{caixa?.Replace("'", "''")}' and filial = {filial} ", "client_id_shipay", "N", "client_id_shipay", "");

                if (client_id_shipay == "0")
                    throw new TokenCaixaNaoEncontradoException(caixa, filial);

                return client_id_shipay;
            }
            catch (BusinessException e)
            {
                Logger<ShipayDatabaseLogger>.LogWarning(e, $"Erro ao buscar client_id_shipay do caixa {caixa} e filial {filial} | Caixa não encontrado");
                throw new BusinessException($"Não foi possível buscar o token cadastrado para o caixa {caixa} loja {filial}, verifique se a versão do DorvaTro está atualizada e com o token do caixa cadastrado corretamente. ");
            }
            catch (Exception e)
            {
                Logger<ShipayDatabaseLogger>.LogError(e, $"Erro inesperado ao buscar client_id_shipay do caixa {caixa} e filial {filial}", true);
                throw;
            }
        }
    }
}
