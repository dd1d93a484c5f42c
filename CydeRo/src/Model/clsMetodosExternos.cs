/*
 * Reads rows from the external table named in the model and acts on them: it requests voiding of
 * number ranges from a web service, exports XML files, and checks the status of two services.
 * ExecutaInutilizacao turns each row into a WSLacuna and starts one InutilizarSalto task per row,
 * then blocks until every task ends. ExportationXML passes export rows, ordered by expdata, one at
 * a time to clsGeralPainel.WSExportarArquivosXML while a waiting form counts progress. The model
 * given to the constructor is the only shared state, supplying the table name, export path,
 * caixa-number flag and filial.
 */
using LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using CydeRo.Services;
using EvneNex.Model;
using EvneNex.Model.DTOs;

namespace CydeRo.Model
{
    public class clsMetodosExternos
    {
        /// <summary>
        /// Every method reads its settings from this model, which is set once in the constructor
        /// and never replaced here.
        /// </summary>
        private mdlMetodosExternos mdl;
        public clsMetodosExternos(mdlMetodosExternos mdl_)
        {
            mdl = mdl_;
        }

        public void ExecutaInutilizacao()
        {
            // Only an exactly empty name returns here; a null name is not equal to string.Empty,
            // so it goes on to TabelaExiste.
            if (mdl.TabelaExterna == string.Empty)
            {
                return;
            }

            // A name whose table does not exist also ends the method with no message.
            if (!EvneNex.Model.BaseModel.TabelaExiste(mdl.TabelaExterna))
            {
                return;
            }

            //Consulta saltos que devem ser Inutilizados
            string query = "select filial,serie,caixa,numini,numfim,tipo from " + mdl.TabelaExterna;
            DataTable dt = EvneNex.Model.BaseModel.ExecutaQueryDT(query);
            var pedidos = new List<Task>();
            foreach (DataRow dr in dt.Rows)
            {
                WSLacuna lacuna = new WSLacuna();
                lacuna.nLojaNFCe = Convert.ToInt32(dr["filial"]);
                lacuna.iSerieNFCe = Convert.ToInt32(dr["serie"]);
                lacuna.nCaixa = Convert.ToInt32(dr["caixa"]);
                lacuna.lNumNFCeIni = Convert.ToInt32(dr["numini"]);
                lacuna.lNumNFCeFin = Convert.ToInt32(dr["numfim"]);
                // Recriar is true only when tipo, upper-cased, equals EXPORTARXML, so
                // "exportarXml" also counts; any other value asks for a plain voiding.
                lacuna.Recriar = dr["tipo"].ToString().ToUpper() == "EXPORTARXML";
                // The task is stored without awaiting, so a row's request can start before the
                // next row is read.
                pedidos.Add(InutilizarSalto(lacuna, lacuna.Recriar));
            }
            Task.WaitAll(pedidos.ToArray()); // the caller (--externoinutilizacao) ends the program on return
        }

        /// <summary>
        /// The loop in ExecutaInutilizacao moves on at the first await and waits for all at its end. Requests for
        /// several rows can run at once, and their message boxes may appear in any order.
        /// </summary>
        private async Task InutilizarSalto(WSLacuna lacuna, bool Recriar)
        {
            try
            {
                // The end number is copied so it can go by ref into ValidaFaixaNumeracao, which
                // may change it.
                var lNumNFCeFin = lacuna.lNumNFCeFin;
                // When Recriar is true, short-circuiting skips the range check here and the caixa
                // check below, so recreation goes straight to the service; if the range check
                // returns false the task ends silently.
                if (Recriar || EvneNex.Util.ValidaFaixaNumeracao(lacuna.nLojaNFCe, lacuna.iSerieNFCe, lacuna.nCaixa, lacuna.lNumNFCeIni, ref lNumNFCeFin, true))
                {
                    // When Recriar skipped validation, the copy is unchanged and this write does
                    // nothing.
                    lacuna.lNumNFCeFin = lNumNFCeFin;
                    if (Recriar || EvneNex.Util.ValidaCaixaAtivo(lacuna.nCaixa, lacuna.nLojaNFCe))
                    {
                        WSProcessosService ws = new WSProcessosService(new WebRequestService());
                        InutilizacaoDto dto = new InutilizacaoDto
                        {
                            Caixa = lacuna.nCaixa,
                            Loja = lacuna.nLojaNFCe,
                            SerieNFCe = lacuna.iSerieNFCe.ToString(),
                            NumINI = lacuna.lNumNFCeIni,
                            NumFIM = lacuna.lNumNFCeFin,
                            Data = DateTime.Now,
                            MotivoInut = ""
                        };
                        // The blocking service call runs on the thread pool; because of
                        // ConfigureAwait(false), the code after it, message boxes included, may
                        // run off the UI thread.
                        var retorno = await Task.Run(() => ws.InutilizarFaixaXML(dto)).ConfigureAwait(false);

                        // A null reply ends the task with no message.
                        if (retorno != null)
                        {
                            string path_ = mdl.PathExportacao;
                            if (string.IsNullOrEmpty(path_))
                            {
                                // Without a configured path, filial 3 on day 7 of the month gives
                                // a path ending in Dia-07\Filial-03\Inutilizados under the base
                                // directory's NFCe month folder.
                                path_ = clsGeralBM.RetornaDiretorioBase() + "NFCe\\" + DateTime.Now.ToString("MM-yyyy") + "\\Dia-" +
                                    DateTime.Now.Day.ToString("00") + "\\Filial-" + lacuna.nLojaNFCe.ToString("00") +
                                    "\\Inutilizados";
                            }
                            if (!Recriar)
                            {
                                MessageBox.Show("cStat: " + retorno.Response.infInut.cStat.ToString() + "\n\r" + "xMotivo: " +
                                    retorno.Response.infInut.xMotivo, "Orvalho Informática", MessageBoxButtons.OK,
                                    MessageBoxIcon.Warning);
                            }
                            else
                            {
                                // With ExportaNumeroCaixa, caixa 5 gives "005" as the last part of
                                // the file name; otherwise the name ends in ".xml.".
                                string strCaixa = mdl.ExportaNumeroCaixa ? Convert.ToInt32(lacuna.nCaixa).ToString("000") : "";
                                // The file is written before cStat is checked, so it is saved even
                                // when the following message reports a failure.
                                EvneNex.Util.SalvarXML(EvneNex.Util.Base64ToString(retorno.Xml), path_ + "\\NFe" + retorno.Response.infInut.nProt + "-InutNFe.xml." + strCaixa);
                                // Only these three cStat values lead to the success message; any
                                // other shows the returned code and reason.
                                if (retorno.Response.infInut.cStat == 102 || retorno.Response.infInut.cStat == 206 || retorno.Response.infInut.cStat == 563)
                                    MessageBox.Show("Arquivo recriado no diretório " + path_, "Orvalho Informática", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                else
                                    MessageBox.Show("Não foi possível recriar o arquivo, retorno SEFAZ: " + "\r\n" + " cStat: " + retorno.Response.infInut.cStat.ToString() + "\n\r" + "xMotivo: " +
                                    retorno.Response.infInut.xMotivo, "Orvalho Informática", MessageBoxButtons.OK,
                                    MessageBoxIcon.Warning);
                            }
                        }
                    }
                    else
                    {
                        // Reached only when Recriar is false, the range passed and the caixa was
                        // reported inactive.
                        MessageBox.Show("Atenção o caixa " + lacuna.nCaixa.ToString() + " não está ativo no sistema!",
                            "Orvalho Informática", MessageBoxButtons.OK,
                            MessageBoxIcon.Warning);
                    }
                }
            }
            catch (Exception)
            {
                // The rethrow faults the task, so Task.WaitAll in ExecutaInutilizacao raises it
                // wrapped in an AggregateException.
                throw;
            }
        }

        /// <summary>
        /// The body contains no await, so it runs synchronously; as an async void method, an
        /// exception is raised on the caller's synchronization context rather than returned in a
        /// task.
        /// </summary>
        public async void ExportationXML()
        {
            try
            {
                List<WSRow> ListaWSRows = new List<WSRow>();

                using (Forms.formAguardando form_ = new CydeRo.Forms.formAguardando())
                {
                    // Unlike ExecutaInutilizacao, this method does not check whether the table
                    // name is empty or the table exists.
                    string query = "select * from " + mdl.TabelaExterna + " order by expdata";
                    DataTable dt = EvneNex.Model.BaseModel.ExecutaQueryDT(query);
                    int quant = 0;
                    // Counts progress steps: one per row, plus one when exptipoarq is 2; rows with
                    // types 1, 2, 2 give 5. The second loop steps down by the same rule, so the
                    // counts match.
                    foreach (DataRow dr in dt.Rows)
                    {
                        quant++;
                        // The direct (int) cast requires the column to hold Int32 values; any
                        // other type throws InvalidCastException.
                        if ((int)dr["exptipoarq"] == 2)
                            quant++;
                    }

                    form_.Add(quant, "Selecionando movimento ...");

                    foreach (DataRow dr in dt.Rows)
                    {
                        WSRow reg = new WSRow();
                        reg.strDataRec = dr["expdata"].ToString(); 
                        reg.StrChaveNFe = dr["expchave"].ToString();
                        reg.nCaixa = Convert.ToInt32(dr["expcaixa"]);
                        // exptipo fills both nStatus and Status_arq.
                        reg.nStatus = Convert.ToInt32(dr["exptipo"]);
                        reg.iTipoArq = Convert.ToInt32(dr["exptipoarq"]);
                        reg.StrProtocoloNFCe = dr["expprotocolo"].ToString();
                        reg.nLojaNFCe = Convert.ToInt32(dr["expfilial"]);
                        reg.iSerieNFCe = Convert.ToInt32(dr["expserie"]);
                        reg.lNumNFCe = Convert.ToInt32(dr["expnfceinicial"]);
                        reg.lNRV = Convert.ToInt32(dr["expnrv"]);
                        reg.n_cStat = Convert.ToString(dr["expcstat"]);
                        reg.Status_arq = Convert.ToInt32(dr["exptipo"]);
                        reg.StrProtocoloNFCeAut = dr["expprotocoloaut"].ToString();

                        reg.idregistro = Convert.ToDouble(dr["expid"]);
                        reg.modelo = Convert.ToInt32(dr["expmodelo"]);

                        ListaWSRows.Add(reg);
                        // The list holds a single row at each call, so every row is exported on
                        // its own and the list is cleared afterwards.
                        clsGeralPainel.WSExportarArquivosXML(ListaWSRows, mdl.PathExportacao, mdl.ExportaNumeroCaixa, false);
                        ListaWSRows.Clear();

                        // Each -1 takes one step off the count set earlier.
                        form_.Add(-1, "");
                        if ((int)dr["exptipoarq"] == 2)
                            form_.Add(-1, "");
                    }
                    form_.Close();
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        public void ConsultaStatusSEFAZ()
        {
            string pDescricao = "";
            string retorno;

            using (Forms.formAguardando form_ = new CydeRo.Forms.formAguardando())
            {
                form_.ExibirForm("Verificando Status WS Sefaz");
                // The description comes back by ref; an empty value means the service gave no
                // reply.
                clsGeralPainel.WsStatusWS(ref pDescricao, mdl.Filial);
                form_.Close();
            }

            // An empty description selects the fallback text here and the warning icon in the next
            // line.
            retorno = string.IsNullOrEmpty(pDescricao) ? "Não houve retorno do serviço do WSLinear, verifique se o mesmo está ativo e tente novamente." : pDescricao;
            MessageBox.Show(retorno, "Orvalho Informática", MessageBoxButtons.OK, string.IsNullOrEmpty(pDescricao) ? MessageBoxIcon.Warning :  MessageBoxIcon.Information);
        }

        public void ConsultaStatusWSLinear()
        {
            string pStatusWS = "";
            string retorno;

            using (Forms.formAguardando form_ = new CydeRo.Forms.formAguardando())
            {
                form_.ExibirForm("Verificando Status WS Linear");
                // The status text comes back by ref, and an empty value again selects the fallback
                // text and warning icon.
                clsGeralPainel.TesteWSLinear(ref pStatusWS);
                form_.Close();
            }

            retorno = string.IsNullOrEmpty(pStatusWS) ? "Não houve retorno do serviço do WSLinear." : pStatusWS;
            MessageBox.Show(retorno, "Orvalho Informática", MessageBoxButtons.OK, string.IsNullOrEmpty(pStatusWS) ? MessageBoxIcon.Warning : MessageBoxIcon.Information);
        }
    }
}
