/*
 * Finds one store's NFC-e files that are still in status_arq 3 or 9 and passes each one to
 * ManutencaoRegistros.RecriarContPend to be rebuilt. Executar skips rows whose stored rejection
 * code blocks processing and logs every rebuilt row. Its Logger is created per call and disposed
 * in finally.
 */
using System;
using System.Data;
using CydeRo.Entities;
using EvneNex;
using EvneNex.DB;
using EvneNex.Entities.Vendas;
using EvneNex.Model;

namespace DorveTo.Model.Processamentos
{
    public class ContPendNaoTransmitido
    {
        private ManutencaoRegistros _manutencaoRegistros;
        /// <summary>
        /// Readonly, so only the constructor can replace the Processamento default.
        /// </summary>
        private readonly TipoLog _tipoLog = TipoLog.Processamento;

        public ContPendNaoTransmitido(TipoLog tipoLog = TipoLog.Processamento)
        {
            _tipoLog = tipoLog;
        }

        /// <summary>
        /// Returns true whether or not any row matched; exceptions are logged with their stack
        /// trace and rethrown.
        /// </summary>
        public bool Executar(ProcessamentoDados procDados)
        {
            string csql = "";
            int in_statusLinearArqs = 0, in_tipo_arq = 0, in_cStat = 0;

            var Log = new Logger("Processamento 4 - Contingencia Nao Transmitida e 5 - Pendente Nao Transmitido", _tipoLog);

            try
            {
                _manutencaoRegistros = new ManutencaoRegistros(Log);

                csql = "select ws.id,ws.data,ws.NomeArq,ws.caixa,ws.rv,ws.num_nfce,ws.serie,ws.loja,ws.tipo_arq,ws.status_arq,ws.chaveNFe,ws.WsNProt_trans,ws.wscstat, ws.qtdrej, ws.vlrNFCe, ws.cod_mod from " + procDados.TabelaWSLinearArqs + " ws ";
                csql += "inner join cadecf on ws.loja = cadecf.filial and ws.caixa = cadecf.caixa ";
                csql = csql + "WHERE ws.loja = " + procDados.Loja.ToString() + " ";
                // Only caixas with cadecf.tipo 3 are included. The optional filter text is
                // appended after this condition, so it must start with a connector such as AND.
                csql += "and cadecf.tipo = 3 and ws.tipo_arq in(1,2,3) and ws.status_arq in(3,9)";
                if (procDados.filtros != null && procDados.filtros.csqlFiltroWS != "")
                {
                    csql = csql + procDados.filtros.csqlFiltroWS;
                }
                // Descending status_arq processes every status 9 row before any status 3 row.
                csql += " order by ws.status_arq desc";

                DataTable dtWSLinear = BaseModel.ExecutaQueryDT(csql);
                if (dtWSLinear != null && dtWSLinear.Rows.Count > 0)
                {
                    foreach (DataRow row in dtWSLinear.Rows)
                    {
                        in_statusLinearArqs = Convert.ToInt32(row["status_arq"]);
                        in_tipo_arq = Convert.ToInt32(row["tipo_arq"]);
                        // These three columns must be non-null: Convert.ToInt32 throws on DBNull,
                        // and the catch ends the run.
                        in_cStat = Convert.ToInt32(row["wscstat"]);

                        // A row flagged here is logged and left unchanged.
                        if (clsGeralBM.Validar_CodRejeicaoNaoPermiteProcessar(in_cStat))
                        {
                            Log.CriarLog("NFCe: " + row["num_nfce"].ToString() + " com código de Rejeição " + in_cStat + " não permite processamento. Não será possível prosseguir.", false, false, false);
                            continue;
                        }

                        //verificar status do arquivo...
                        if (in_statusLinearArqs == 9 || in_statusLinearArqs == 3)
                        {
                            Log.CriarLog("Contingencia/Pendente não transmitido Loja " + row["loja"].ToString() + " Data " + row["data"].ToString() + ", dados: caixa = " + row["caixa"].ToString() + " and serie = " + row["serie"].ToString() + " and num_cfe = " + row["num_nfce"].ToString(), false, false, false);
                            // The last argument is 0 for both statuses.
                            _manutencaoRegistros.RecriarContPend(procDados, in_tipo_arq, row, 0);
                        }
                    }
                    dtWSLinear.Dispose();
                }
                return true;
            }
            catch (Exception ex)
            {
                Log.CriarLog("Falha ao processar Divergência de Contingencia e Pendente não transmitida: " + ex.Message + " / " + ex.StackTrace, false, false, false);
                throw;
            }
            finally
            {
                // Disposing in finally closes the log on a normal return and on a rethrow.
                if (Log != null)
                {
                    Log.Dispose();
                }
            }
        }
    }
}
