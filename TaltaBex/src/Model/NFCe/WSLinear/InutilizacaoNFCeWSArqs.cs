/*
 * Implements IProcessamentoInutilizacaoWS with two Processar overloads that each open their own
 * SQLite connection, write through a CydeRo entity built on it, and dispose the connection on
 * exit. Neither catches exceptions, so failures reach the caller, and true is returned otherwise.
 */
using TaltaBex.Interfaces;
using TaltaBex.Models;
using System.Data;
using CydeRo.Entities;
using EvneNex.DB;

namespace TaltaBex.Model.NFCe.WSLinear
{
    public class InutilizacaoNFCeWSArqs : IProcessamentoInutilizacaoWS
    {
        public InutilizacaoNFCeWSArqs()
        {
        }

        /// <summary>
        /// Copies the voided range into a CydeRoFxInut and inserts it on a new SQLite connection.
        /// The result is always true, and a failed insert surfaces only as an exception.
        /// </summary>
        public bool Processar(InutilizacaoManual inutilizacao)
        {
            // The entity is created with this connection, so Inserir has to run inside the using
            // block, before the connection is disposed.
            using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.SqLite))
            {
                var inut = new CydeRoFxInut(conexao)
                {
                    Caixa = inutilizacao.Caixa,
                    Data = inutilizacao.Data,
                    Filial = inutilizacao.Filial,
                    Mes_Salto = inutilizacao.MesSalto,
                    nProt = inutilizacao.Protocolo,
                    NumFIM = inutilizacao.NumFin,
                    NumINI = inutilizacao.NumIni,
                    Serie = inutilizacao.Serie,
                    XMLNFCE_INUT = inutilizacao.Xml                    
                };

                inut.Inserir();
            }


            return true;
        }

        /// <summary>
        /// Builds a new CydeRoArqs for dados.DataTabela on a fresh connection, copies only ChaveNFe
        /// onto it, then calls Atualizar with the original dados; the result is true unless an
        /// exception propagates.
        /// </summary>
        public bool Processar(CydeRoArqs dados)
        {
            using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.SqLite))
            {
                new CydeRoArqs(dados.DataTabela, conexao)
                {
                    ChaveNFe = dados.ChaveNFe
                }.Atualizar(dados);
            }

            
            return true;
        }
    }
}
