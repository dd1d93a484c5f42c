using TaltaBex;
using Microsoft.VisualBasic.Logging;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using System.Windows.Forms;
using CydeRo.Interfaces;
using EvneNex.Model;
using EvneNex.Model.DTOs;

namespace CydeRo
{
    public partial class FrmPainel : Form
    {
        /// <summary>
        /// Setting Value in code ignores ReadOnly, so rows locked after a successful void are
        /// ticked as well.
        /// </summary>
        private void chkSelTodos_CheckedChanged(object sender, EventArgs e)
        {
            for (int i = 0; i <= dtgSaltos.Rows.Count - 1; i++)
            {
                dtgSaltos.Rows[i].Cells[0].Value = chkSelTodos.Checked;
            }
        }

        /// <summary>
        /// Builds one WSLacuna per ticked row, reading the columns by name. A non-numeric cell
        /// makes Convert throw.
        /// </summary>
        private List<WSLacuna> ObterFaixasSelecionadas()
        {
            List<WSLacuna> lstFaixas = new List<WSLacuna>();
            for (int linha = 0; linha <= dtgSaltos.Rows.Count - 1; linha++)
            {
                // An unticked cell may hold null, so Value is tested before conversion.
                if (dtgSaltos.Rows[linha].Cells[0].Value != null && Convert.ToBoolean(dtgSaltos.Rows[linha].Cells[0].Value))
                {
                    WSLacuna lacuna = new WSLacuna();
                    lacuna.nCaixa = Convert.ToInt32(dtgSaltos["caixalacuna", linha].Value);
                    lacuna.nLojaNFCe = Convert.ToInt32(dtgSaltos["filiallacuna", linha].Value);
                    lacuna.iSerieNFCe = Convert.ToInt32(dtgSaltos["serielacuna", linha].Value);
                    lacuna.lNumNFCeIni = Convert.ToInt64(dtgSaltos["iniciolacuna", linha].Value);
                    lacuna.lNumNFCeFin = Convert.ToInt64(dtgSaltos["finallacuna", linha].Value);
                    // A row whose action button reads "EXPORTARXML" (in any case) is flagged
                    // Recriar. Voiding skips these rows and recreation drops them as already
                    // voided at SEFAZ.
                    lacuna.Recriar = Convert.ToString(dtgSaltos["btnInutFaixa", linha].Value).ToUpper() == "EXPORTARXML";
                    // The row reference is kept so a successful void can untick, lock and grey the
                    // same grid row later.
                    lacuna.row = dtgSaltos.Rows[linha];
                    lstFaixas.Add(lacuna);
                }
            }
            return lstFaixas;
        }
        /// <summary>
        /// Sends the ticked ranges to SEFAZ for voiding, one at a time and in grid order, skipping
        /// the ones flagged Recriar.
        /// </summary>
        private async void btnInutTodos_Click(object sender, EventArgs e)
        {
            try
            {
                // VerificaEmpCFe sets _validaEmpCFe, so it must run before the test below reads
                // it.
                EvneNex.Util.VerificaEmpCFe(cboFilialLacunas.Text);
                if (EvneNex.Util._validaEmpCFe == (int)CodigoModelo.CFe)
                {
                    MessageBox.Show("Acesso Inutilização XML, não permitido para empresas emissoras de CFe.", "Inutilização XML", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
                String pathStorage = "";
                Boolean exportBox = false;
                var lstlacuna = ObterFaixasSelecionadas();
                if (lstlacuna.Count == 0)
                {
                    MessageBox.Show("Nenhum registro foi selecionado para inutilização.", "Inutilização XML", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
                // Only the loja of the first selected range is checked with SEFAZ.
                if (!CydeRo.Model.clsGeralPainel.ValidaSefazMensagem(lstlacuna[0].nLojaNFCe)) return;
                if (lstlacuna.Count > 0)
                {

                    CydeRo.Model.clsGeralPainel.MensagemAguarde(this, "Aguarde, inutilizando numerações...", lstlacuna.Count);
                    int processados = 0;
                    foreach (WSLacuna lacunas in lstlacuna)
                    {
                        if (!lacunas.Recriar)
                        {
                            // With aguarde true, each call ends by calling MensagemAguardeClose.
                            // The progress update below therefore runs only while FrmWait is still
                            // visible.
                            await InutilizarSaltoAsync(lacunas, false, pathStorage, exportBox, dtgSaltos, this, true, dtMes.Value.ToString("MM-yy"));
                            processados++;
                            if (CydeRo.Model.clsGeralPainel.FrmWait != null && CydeRo.Model.clsGeralPainel.FrmWait.PgrWait.Visible)
                            {
                                CydeRo.Model.clsGeralPainel.FrmWait.PgrWait.Value = processados;
                                CydeRo.Model.clsGeralPainel.FrmWait.AtualizarContador();
                                // DoEvents lets the progress bar repaint between awaited ranges.
                                Application.DoEvents();
                            }
                        }
                    }
                    // The wait form is also released in the catch, so an error does not leave it
                    // open.
                    CydeRo.Model.clsGeralPainel.FecharAguarde = true;
                    for (int linha = 0; linha <= dtgSaltos.Rows.Count - 1; linha++)
                    {
                        // Zero converts to false, so ObterFaixasSelecionadas treats these rows as
                        // unticked.
                        dtgSaltos.Rows[linha].Cells[0].Value = 0;
                    }
                    MessageBox.Show("Todos os registros foram enviados para Inutilização. Os registros que não forem afetados deverão ser verificados manualmente!", "Inutilização", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
                else
                {
                    MessageBox.Show("Não há nenhum registro selecionado no GRID para inutilização, verifique.", "Inutilização", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }



            }
            catch (Exception ex)
            {
                CydeRo.Model.clsGeralPainel.FecharAguarde = true;
                EvneNex.Util.CriarLog("Ocorreu erro ao realizar o processamento: " + ex.Message + ex.StackTrace, "FrmPainel", "btnInutTodos_Click", false, false);
                MessageBox.Show("Ocorreu erro ao realizar o processamento: " + ex.Message + ex.StackTrace, "Inutilização", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }


        }

        /// <summary>
        /// Sends the ticked ranges that are not yet voided to the PDVs on a worker thread, so the
        /// missing XML, RV and TF files get rebuilt.
        /// </summary>
        private async void btnRecriarSelecionados_Click(object sender, EventArgs e)
        {
            try
            {
                EvneNex.Util.VerificaEmpCFe(cboFilialLacunas.Text);
                if (EvneNex.Util._validaEmpCFe == (int)CodigoModelo.CFe)
                {
                    MessageBox.Show("Acesso Inutilização XML, não permitido para empresas emissoras de CFe.", "Inutilização XML", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }

                var faixas = ObterFaixasSelecionadas();
                if (faixas.Count == 0)
                {
                    MessageBox.Show("Nenhum registro foi selecionado para recriação.", "Recriar Arquivos", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }

                // Faixas já inutilizadas na SEFAZ não precisam recriar os arquivos.
                int faixasJaInutilizadas = faixas.RemoveAll(f => f.Recriar);
                if (faixas.Count == 0)
                {
                    MessageBox.Show("As faixas selecionadas já possuem protocolo de inutilização na SEFAZ e não podem ser enviadas para recriação.", "Recriar Arquivos", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }

                // Versions and active state are checked before the confirmation, so the user is
                // never asked about ranges that would be refused.
                if (!ValidarCaixasParaRecriacao(faixas)) return;

                string msgConfirmacao = "Confirma o envio de " + faixas.Count + " faixa(s) selecionada(s) para recriação de XML, RV e TF no PDV?";
                // The count returned by RemoveAll tells the user how many ranges were left out.
                if (faixasJaInutilizadas > 0) msgConfirmacao += "\n" + faixasJaInutilizadas + " faixa(s) já inutilizada(s) na SEFAZ será(ão) desconsiderada(s).";
                if (MessageBox.Show(this, msgConfirmacao, "Recriar Arquivos", MessageBoxButtons.YesNo, MessageBoxIcon.Question) != DialogResult.Yes) return;

                CydeRo.Model.clsGeralPainel.MensagemAguarde(this, "Aguarde, enviando faixas para recriação...", faixas.Count);
                // Progress<int> is created on the UI thread and captures its context. Reports from
                // the Task.Run worker therefore update FrmWait on the UI thread.
                var progresso = new Progress<int>(valor =>
                {
                    if (CydeRo.Model.clsGeralPainel.FrmWait != null && CydeRo.Model.clsGeralPainel.FrmWait.PgrWait.Visible)
                    {
                        CydeRo.Model.clsGeralPainel.FrmWait.PgrWait.Value = valor;
                        CydeRo.Model.clsGeralPainel.FrmWait.AtualizarContador();
                    }
                });

                var recriarFaixaService = new CydeRo.Services.RecriarFaixaInutilizacaoService();
                // The date is read from the control before Task.Run, because the worker thread
                // must not touch the form's controls.
                DateTime mesReferencia = dtMes.Value;
                var resultado = await Task.Run(() => recriarFaixaService.EnviarFaixasParaRecriacao(faixas, mesReferencia, progresso));
                CydeRo.Model.clsGeralPainel.FecharAguarde = true;

                // The monitoring status becomes AguardandoPDVEmissao if at least one range was
                // sent, and NaoListado if none was.
                if (resultado.FaixasEnviadas > 0) ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.EmExecucaoPainel, tipoManutencaoRegistros.RecriarXMLFaltante);
                else ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.NaoExecutado, tipoManutencaoRegistros.RecriarXMLFaltante);

                // Selections are cleared whether or not the send had errors.
                for (int linha = 0; linha <= dtgSaltos.Rows.Count - 1; linha++) dtgSaltos.Rows[linha].Cells[0].Value = false;
                if (resultado.Erros.Count == 0) MessageBox.Show("As faixas selecionadas foram enviadas para recriação de XML, RV e TF. Você pode acompanhar os registros processados através do GRID em Utilitários > Manutenção de Registros > Exibir Registros.", "Recriar Arquivos", MessageBoxButtons.OK, MessageBoxIcon.Information);
                else MessageBox.Show("O envio foi finalizado com pendências:\n" + string.Join("\n", resultado.Erros), "Recriar Arquivos", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
            catch (Exception ex)
            {
                CydeRo.Model.clsGeralPainel.FecharAguarde = true;
                // A failed send marks the monitoring status as NaoListado.
                ManutencaoRegistros_AtualizarMonitoramento(TipoStatusProcessamento.NaoExecutado, tipoManutencaoRegistros.RecriarXMLFaltante);
                EvneNex.Util.CriarLog("Ocorreu erro ao enviar faixas para recriação: " + ex.Message + ex.StackTrace, "FrmPainel", "btnRecriarSelecionados_Click", false, false);
                MessageBox.Show("Ocorreu erro ao realizar o processamento: " + ex.Message, "Recriar Arquivos", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Valida em uma única chamada por caixa/loja se a versão e a inicialização permitem recriar os arquivos.
        /// </summary>
        private bool ValidarCaixasParaRecriacao(List<WSLacuna> faixas)
        {
            // Anonymous types compare by property values, so Distinct runs the version and active
            // checks once per loja/caixa pair, however many ranges that pair has.
            foreach (var caixa in faixas.Select(f => new { f.nLojaNFCe, f.nCaixa }).Distinct())
            {
                string oMensagem = "";
                string sVersao = CydeRo.Model.ProcessamentosAutomaticos.VersaoPDV(caixa.nCaixa, caixa.nLojaNFCe, ref oMensagem);
                // Validation stops only when a message comes back with no version. A version that
                // arrives with a message is still checked.
                if (oMensagem != "" && sVersao == "")
                {
                    MessageBox.Show(this, oMensagem, "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    return false;
                }

                try
                {
                    string[] vet = sVersao.Split('.');
                    double versao = Convert.ToDouble(Convert.ToInt32(vet[0]).ToString("00") + Convert.ToInt32(vet[1]).ToString("00") + Convert.ToInt32(vet[vet.Length - 1]).ToString("00"));
                    if (versao < 200501)
                    {
                        MessageBox.Show(this, "A versão do caixa " + caixa.nCaixa.ToString("000") + " está desatualizada e não possui a implementação de recriar arquivos.\nVersão do caixa: " + Convert.ToInt32(vet[0]).ToString("00") + "." + Convert.ToInt32(vet[1]).ToString("00") + "." + Convert.ToInt32(vet[2]).ToString("00") + "\nVersão mínima:   20.05.01\nSerá necessário providenciar a atualização do PDV para continuar.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return false;
                    }

                    if (!EvneNex.Util.ValidaCaixaAtivo(caixa.nCaixa, caixa.nLojaNFCe))
                    {
                        MessageBox.Show(this, "O caixa " + caixa.nCaixa.ToString("000") + " não está ativo. Será necessário inicializa-lo para continuar.", "WSLinear Painel", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return false;
                    }
                }
                catch (Exception) { }
            }
            return true;
        }

        /// <summary>
        /// Voids one range at SEFAZ and branches on the returned cStat. Cstat 102 locks the grid
        /// row and records the protocol. Cstats 102 and 110 move the XML, RV and .mon files. Cstats
        /// 103 and 104 take the batch path.
        /// </summary>
        private async Task InutilizarSaltoAsync(WSLacuna lacuna, bool ExibirMensagem, string pathStorage, bool exportBox, DataGridView dtgSaltos, Form form, bool aguarde, string mesAno)
        {
            // The index is -1 when the range has no grid row.
            int iLinha = lacuna.row?.Index ?? -1;

            try
            {
                string oMensagem = "";
                string cInutilizado = "";
                string sLojaBD = lacuna.nLojaNFCe.ToString("");
                string sCaixaBD = lacuna.nCaixa.ToString("");
                //Monta objeto
                InutilizacaoDto oInutilizacao = new InutilizacaoDto();
                oInutilizacao.ProtocoloInut = lacuna.protocolo;
                oInutilizacao.Loja = Convert.ToInt32(sLojaBD);
                oInutilizacao.Caixa = Convert.ToInt32(sCaixaBD);
                oInutilizacao.SerieNFCe = lacuna.iSerieNFCe.ToString("");
                oInutilizacao.NumINI = Convert.ToInt64(lacuna.lNumNFCeIni);
                oInutilizacao.NumFIM = Convert.ToInt64(lacuna.lNumNFCeFin);
                oInutilizacao.Data = DateTime.Now;
                oInutilizacao.Data = DateTime.Now;

                await _wsProcessosService.InitWsEnvioNFe();

                var result = await _wsProcessosService.InutilizarFaixaAsync(oInutilizacao);

                if (result.Response == null)
                {
                    cInutilizado = "Inutilização não retornou retorno. Usado NFCe Cheio para tentar Inutilizar o range.";
                    result.UltimaNFCeCheio = false;
                    oMensagem = "Ocorreu erro ao realizar a Inutilização.\r\nErro: " + result.Xml;
                    if (aguarde) CydeRo.Model.clsGeralPainel.MensagemAguardeClose();
                    MessageBox.Show(oMensagem, "Inutilização", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }

                if (result.Response.infInut.cStat == "102")
                {
                    cInutilizado = "Inutilização da Lacuna Realizada com sucesso!";
                    result.UltimaNFCeCheio = false;
                    oMensagem = "A Inutilização foi concluída com sucesso.\r\n"
                              + $"{pathStorage}NFe{result.Response.infInut.nProt}";
                    // Exceptions from saving the void XML are rethrown and end in this method's
                    // catch. Its bool result is not read.
                    InutilizarRecriarSalto(lacuna, pathStorage, exportBox);

                    // A voided row is unticked and locked so it cannot be selected again.
                    dtgSaltos.Rows[iLinha].Cells[0].Value = false;
                    dtgSaltos.Rows[iLinha].Cells[0].ReadOnly = true;

                    lacuna.row.DefaultCellStyle.BackColor = System.Drawing.Color.Gainsboro;

                    TopWs oTopWs = new TopWs();
                    oTopWs.CaixaNFCe = lacuna.nCaixa;
                    oTopWs.LojaNFCe = lacuna.nLojaNFCe;
                    oTopWs.SerieNFCe = lacuna.iSerieNFCe.ToString();
                    oTopWs.NumNota = 0;
                    oTopWs.DataEmissaoNFCe = DateTime.Now;
                    oTopWs.TopCupomFiscal = "I";
                    oTopWs.TopCupomFiscalChave = result.Response.infInut.nProt;
                    oTopWs.TopCupomFiscalSincronizada = 1;
                    oTopWs.TopCupomFiscalDataSincronismo = DateTime.Now;
                    oTopWs.TopCupomFiscalDetalhado = result.Response.infInut.xMotivo;

                    // result now holds the reply from AtualizaTopWsAsync. The cStat tests further
                    // down read this object, not the SEFAZ reply.
                    result = await _wsProcessosService.AtualizaTopWsAsync(oTopWs, 0);
                    btnPesquisar_Click(sender, e);
                }
                else if (result.Response.infInut.cStat == "103")
                {
                    cInutilizado = result.Response.infInut.xMotivo;
                    result.UltimaNFCeCheio = false;
                    oMensagem = "O lote de envio foi recebido. Tente consultar novamente em instantes! \r\n" + pathStorage;
                }
                else if (result.Response.infInut.cStat == "104")
                {
                    cInutilizado = result.Response.infInut.xMotivo;
                    result.UltimaNFCeCheio = false;
                    oMensagem = "O lote de envio foi processado. Tente consultar novamente em instantes! \r\n" + pathStorage;
                }
                else if (result.Response.infInut.cStat == "402")
                {
                    cInutilizado = result.Response.infInut.xMotivo;
                    result.UltimaNFCeCheio = false;
                    oMensagem = "Há nota(s) na(s) numeração(ões) informada(s). A(s) NFCe(s) deverá(ão) ser localizadas e removidas para que a Inutilização seja concluída com sucesso (Apagar XML, RV e TF do PDV Windows). \r\n";
                    oMensagem += "\nDeseja que o WSLinear tente Inutilizar a lacuna novamente considerando que este caixa seja Cheio?";

                    // The row is unticked and locked only when ValidaSefazMensagem returns true.
                    if (CydeRo.Model.clsGeralPainel.ValidaSefazMensagem(lacuna.nLojaNFCe))
                    {
                        dtgSaltos.Rows[iLinha].Cells[0].Value = false;
                        dtgSaltos.Rows[iLinha].Cells[0].ReadOnly = true;
                    }
                }
                else if (result.Response.infInut.cStat == "580" || result.Response.infInut.cStat == "400")
                {
                    cInutilizado = result.Response.infInut.xMotivo;
                    result.UltimaNFCeCheio = false;
                    oMensagem = "O ambiente SEFAZ não está disponível. Tente inutilizar novamente em instantes. \r\n";
                    oMensagem += "\nDeseja que o WSLinear tente inutilizar a lacuna novamente considerando que este caixa seja Cheio?";

                    if (CydeRo.Model.clsGeralPainel.ValidaSefazMensagem(lacuna.nLojaNFCe))
                    {
                        dtgSaltos.Rows[iLinha].Cells[0].Value = false;
                        dtgSaltos.Rows[iLinha].Cells[0].ReadOnly = true;
                    }
                }
                else if (result.Response.infInut.cStat == "487")
                {
                    cInutilizado = result.Response.infInut.xMotivo;
                    result.UltimaNFCeCheio = false;
                    oMensagem = "Foi informado um protocolo para inutilizar, mas o numerador está dentro do próprio intervalo que está sendo inutilizado. Favor entrar em contato com o WSLinear. \r\n";
                }
                else
                {
                    cInutilizado = result.Response.infInut.cStat;
                    result.UltimaNFCeCheio = false;
                    oMensagem = "Ocorreu erro ao realizar a Inutilização do range. Motivo: \r\n";
                }


                //Atualiza o MONIT inutilizado
                if (result.Response.infInut.cStat == "102" || result.Response.infInut.cStat == "110")
                {
                    await _wsProcessosService.AtualizarMonitAsync(sCaixaBD, sLojaBD, mesAno, lacuna.lNumNFCeIni.ToString());

                    // NOT EXISTS keeps a repeated void of the same caixa, loja, start and end from
                    // adding a second row. NUMERIC(9,0) holds range numbers up to 999999999.
                    // USUARIO keeps only the first 10 characters of the login name.
                    var sql = $@"
                -- Caso não exista, criar o registro em NUMERACOES_INUTILIZADAS
                BEGIN
                    DECLARE @nNumIni NUMERIC(9,0) = {lacuna.lNumNFCeIni};
                    DECLARE @nNumFim NUMERIC(9,0) = {lacuna.lNumNFCeFin};

                    IF NOT EXISTS (SELECT 1 FROM NUMERACOES_INUTILIZADAS NI WHERE NI.CAIXA = {sCaixaBD} AND NI.LOJA = {sLojaBD} AND NI.NUM_INI = @nNumIni AND NI.NUM_FIM = @nNumFim)
                        INSERT INTO NUMERACOES_INUTILIZADAS (CAIXA, LOJA, NUM_INI, NUM_FIM, REGISTRO, USUARIO) 
                        VALUES ({sCaixaBD}, {sLojaBD}, @nNumIni, @nNumFim, GETDATE(), LEFT(SUSER_SNAME(),10))
                END";
                    await _wsProcessosService.ExecutaSql(sql);

                    // The range is looked up by both its start and end numbers.
                    var _monit = await _wsProcessosService.GetMonitAsync(sCaixaBD, sLojaBD, mesAno, lacuna.lNumNFCeIni.ToString(), lacuna.lNumNFCeFin.ToString());
                    LogGuard logGuardProcessos = new LogGuard();
                    // Pads to three digits, so caixa 7 becomes "007" in the file names.
                    string _caixa = String.Format("{0:000}", lacuna.nCaixa);
                    //modelo83
                    LinearEstruturaXML.CFe.Completo.XMLCFeMFv007 xcfeProc;
                    //modelo65
                    LinearEstruturaXML.NFE.NFCe.XMLNFCe xnfceProc;

                    foreach (var item in _monit)
                    {
                        if (item.ModeloDocFiscal == "65")
                        {
                            // Convert.ToInt64 drops leading zeros from NumInicio; "000123" goes
                            // into the file name as 123.
                            xnfceProc = EvneNex.Util.Deserializa<LinearEstruturaXML.NFE.NFCe.XMLNFCe>(File.ReadAllText(EvneNex.Util.livroFiscalPath + "nfcexml\\00000000000000000" + item.Filial + "srec000000" + _caixa + item.SerieHost + Convert.ToInt64(item.NumInicio) + "-nfce.xml"), logGuardProcessos);
                            // The copy under the "20_Inutilizados_" prefix is written before the
                            // source is deleted, so the content is kept even when the delete
                            // succeeds.
                            EvneNex.Util.SalvarXML(xnfceProc, EvneNex.Util.livroFiscalPath + "nfcexml\\20_Inutilizados_" + _caixa + "_" + item.Chave + "-nfce.xml");
                            try
                            {
                                // A failed delete is ignored because the renamed copy already
                                // exists.
                                File.Delete(EvneNex.Util.livroFiscalPath + "nfcexml\\00000000000000000" + item.Filial + "srec000000" + _caixa + item.SerieHost + Convert.ToInt64(item.NumInicio) + "-nfce.xml");
                            }
                            catch (Exception)
                            {

                            }

                            // Movendo a RV inutilizada para a pasta de RV Inválidas
                            try
                            {
                                var _pathArqRV = EvneNex.Util.livroFiscalPath + "nfcerv\\_" + item.Chave + "_1.pdf";
                                if (System.IO.File.Exists(_pathArqRV))
                                {
                                    var _pathArqRVInv = EvneNex.Util.livroFiscalPath + "nfcervinv\\_" + item.Chave + "_1-inutilizado.pdf";
                                    // Finds the first free name. If "_1" and "_2" already exist,
                                    // the attempts run "_1", "_1", "_2", "_3", and the file lands
                                    // on "_3".
                                    int w = 1;
                                    while (System.IO.File.Exists(_pathArqRVInv))
                                    {
                                        _pathArqRVInv = EvneNex.Util.livroFiscalPath + "nfcervinv\\_" + item.Chave + "_" + w + "-inutilizado.pdf";
                                        w++;
                                    }
                                    System.IO.File.Move(_pathArqRV, _pathArqRVInv);
                                }
                            }
                            catch (Exception ex)
                            {
                                // Erro ao mover para RV Inválido, apagando
                                System.IO.File.Delete($@"{EvneNex.Util.livroFiscalPath}\nfcerv\_{item.Chave}_1.pdf");
                                EvneNex.Util.CriarLog(oMensagem + ex.Message + ex.StackTrace, "FrmPainel", "InutilizarTodasLacunasToolStripButton_Click", false);
                            }
                        }
                        else
                        {
                            // Any model other than "65" takes the CFe path. On this path the XML
                            // is copied but the source is not deleted and no RV is moved.
                            xcfeProc = EvneNex.Util.Deserializa<LinearEstruturaXML.CFe.Completo.XMLCFeMFv007>(File.ReadAllText(EvneNex.Util.livroFiscalPath + "cfexml\\00000000000000000" + item.Filial + "srec000000" + _caixa + item.SerieHost + Convert.ToInt64(item.NumInicio) + "-cfe.xml"), logGuardProcessos);
                            EvneNex.Util.SalvarXML(xcfeProc, EvneNex.Util.livroFiscalPath + "cfexml\\20_Inutilizados_" + _caixa + "_" + item.Chave + "-cfe.xml");
                        }
                        // The .mon file is removed for every item, whatever the model.
                        File.Delete(EvneNex.Util.livroFiscalPath + "mon\\L" + item.Filial + "_S" + item.SerieHost + "_" + item.NumInicio + "_" + item.NumFim + "_RZI.mon");
                    }
                }
                //TRATAMENTO PARA MENSAGENS DE LOTE
                if (result.Response.infInut.cStat == "103" || result.Response.infInut.cStat == "104")
                {
                    // Only cStat 103 inserts the range and copies the files under the
                    // "00_Em_Lote_" prefix. Cstat 104 goes straight to the updates below.
                    if (result.Response.infInut.cStat == "103")
                    {
                        var sql = $@"
                -- Caso não exista, criar o registro em NUMERACOES_INUTILIZADAS
                BEGIN
                    DECLARE @nNumIni NUMERIC(9,0) = {lacuna.lNumNFCeIni};
                    DECLARE @nNumFim NUMERIC(9,0) = {lacuna.lNumNFCeFin};

                    IF NOT EXISTS (SELECT 1 FROM NUMERACOES_INUTILIZADAS NI WHERE NI.CAIXA = {sCaixaBD} AND NI.LOJA = {sLojaBD} AND NI.NUM_INI = @nNumIni AND NI.NUM_FIM = @nNumFim)
                        INSERT INTO NUMERACOES_INUTILIZADAS (CAIXA, LOJA, NUM_INI, NUM_FIM, REGISTRO, USUARIO) 
                        VALUES ({sCaixaBD}, {sLojaBD}, @nNumIni, @nNumFim, GETDATE(), LEFT(SUSER_SNAME(),10))
                END";
                        await _wsProcessosService.ExecutaSql(sql);
                        // This lookup uses the current date, loja and caixa, not the range numbers
                        // of this lacuna.
                        var pegaMonits = await _wsProcessosService.GetAllMonitInutilizadosAsync(DateTime.Now, sLojaBD, sCaixaBD);
                        string _caixa = String.Format("{0:000}", lacuna.nCaixa);
                        LogGuard logGuardProcessos = new LogGuard();
                        foreach (var monit in pegaMonits)
                        {
                            //modelo83
                            LinearEstruturaXML.CFe.Completo.XMLCFeMFv007 xcfeProc;
                            //modelo65
                            LinearEstruturaXML.NFE.NFCe.XMLNFCe xnfceProc;
                            if (monit.ModeloDocFiscal == "65")
                            {
                                xnfceProc = EvneNex.Util.Deserializa<LinearEstruturaXML.NFE.NFCe.XMLNFCe>(File.ReadAllText(EvneNex.Util.livroFiscalPath + "nfcexml\\00000000000000000" + monit.Filial + "srec000000" + _caixa + monit.SerieHost + Convert.ToInt64(monit.NumInicio) + "-nfce.xml"), logGuardProcessos);
                                // A null deserialization result is not saved here, but the RV move
                                // still runs.
                                if (xnfceProc != null)
                                    EvneNex.Util.SalvarXML(xnfceProc, EvneNex.Util.livroFiscalPath + "nfcexml\\00_Em_Lote_" + _caixa + "_" + monit.Chave + "-nfce.xml");
                                // Movendo a RV inutilizada para a pasta de RV Inválidas
                                try
                                {
                                    var _pathArqRV = EvneNex.Util.livroFiscalPath + "nfcerv\\_" + monit.Chave + "_1.pdf";
                                    if (System.IO.File.Exists(_pathArqRV))
                                    {
                                        var _pathArqRVInv = EvneNex.Util.livroFiscalPath + "nfcervinv\\_" + monit.Chave + "_1-emlote.pdf";
                                        int w = 1;
                                        while (System.IO.File.Exists(_pathArqRVInv))
                                        {
                                            _pathArqRVInv = EvneNex.Util.livroFiscalPath + "nfcervinv\\_" + monit.Chave + "_" + w + "-emlote.pdf";
                                            w++;
                                        }
                                        System.IO.File.Move(_pathArqRV, _pathArqRVInv);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // Erro ao mover para RV Inválido, apagando
                                    System.IO.File.Delete($@"{EvneNex.Util.livroFiscalPath}\nfcerv\_{monit.Chave}_1.pdf");
                                    EvneNex.Util.CriarLog(oMensagem + ex.Message + ex.StackTrace, "FrmPainel", "InutilizarTodasLacunasToolStripButton_Click", false);
                                }
                            }
                            else
                            {
                                xcfeProc = EvneNex.Util.Deserializa<LinearEstruturaXML.CFe.Completo.XMLCFeMFv007>(File.ReadAllText(EvneNex.Util.livroFiscalPath + "cfexml\\00000000000000000" + monit.Filial + "srec000000" + _caixa + monit.SerieHost + Convert.ToInt64(monit.NumInicio) + "-cfe.xml"), logGuardProcessos);
                                if (xcfeProc != null)
                                    EvneNex.Util.SalvarXML(xcfeProc, EvneNex.Util.livroFiscalPath + "cfexml\\00_Em_Lote_" + _caixa + "_" + monit.Chave + "-cfe.xml");
                            }
                            File.Delete(EvneNex.Util.livroFiscalPath + "mon\\L" + monit.Filial + "_S" + monit.SerieHost + "_" + monit.NumInicio + "_" + monit.NumFim + "_RZI.mon");
                        }
                    }

                    // This runs for both 103 and 104.
                    await _wsProcessosService.AtualizarProcessosXMLAsync(sCaixaBD, sLojaBD, mesAno, lacuna.lNumNFCeIni.ToString());
                    //Atualiza o MONIT inutilizado
                    var resultMonit = await _wsProcessosService.AtualizarMonitAsync(sCaixaBD, sLojaBD, mesAno, lacuna.lNumNFCeIni.ToString());

                    // resultMonit.Message must be numeric text, or Convert.ToInt32 throws into the
                    // outer catch. The update matches only loja and start number.
                    var sql2 = $@"UPDATE NUMERACOES_INUTILIZADAS SET MOTIVO = '{Convert.ToInt32(resultMonit.Message)}' WHERE LOJA = '{sLojaBD}' AND num_ini =  '{lacuna.lNumNFCeIni.ToString()}'";
                    result = await _wsProcessosService.ExecutaSql(sql2);

                    result.UltimaNFCeCheio = false;

                }
                // MensagemAguardeClose runs after every range when aguarde is true.
                Boolean lAguarde = aguarde;
                if (lAguarde)
                {
                    CydeRo.Model.clsGeralPainel.MensagemAguardeClose();
                }

                // The message needs a non-empty pathStorage, cStat 102 and ExibirMensagem all at
                // once. btnInutTodos passes "" and false, so the message never appears from there.
                if (pathStorage != "" && result.Response.infInut.cStat == "102" && oMensagem != "" && ExibirMensagem)
                    if (MessageBox.Show(oMensagem, "Inutilização", MessageBoxButtons.OK, MessageBoxIcon.Exclamation) == DialogResult.OK && lAguarde)
                        CydeRo.Model.clsGeralPainel.MensagemAguarde(form, "Aguarde, atualizando grid de faixas...", dtgSaltos.Rows.Count);


            }
            catch (Exception ex)
            {
                MessageBox.Show("Ocorreu erro ao realizar o processamento: " + ex.Message + ex.StackTrace, "Inutilização", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Fetches the void XML for the range and saves it under the protocol number. It returns
        /// false when there is no reply or no Response.
        /// </summary>
        private bool InutilizarRecriarSalto(WSLacuna lacuna, string pathStorage, bool exportBox)
        {
            try
            {
                var result = _wsProcessosService.InutilizarFaixaXML(new InutilizacaoDto
                {
                    Caixa = lacuna.nCaixa,
                    Loja = lacuna.nLojaNFCe,
                    SerieNFCe = lacuna.iSerieNFCe.ToString(),
                    NumINI = lacuna.lNumNFCeIni,
                    NumFIM = lacuna.lNumNFCeFin,
                    Data = DateTime.Now,
                    ProtocoloInut = lacuna.protocolo
                });

                if (result == null || result.Response == null)
                {
                    return false;
                }

                // Assigning pathStorage changes only this method's copy; the caller's value stays
                // as it was. A run on day 5 for loja 3 writes under
                // "...\NFCe\MM-yyyy\Dia-05\Filial-03\Inutilizados".
                if (string.IsNullOrEmpty(pathStorage))
                    pathStorage = EvneNex.Model.clsGeralBM.RetornaDiretorioBase()
                        + @"NFCe\" + DateTime.Now.ToString("MM-yyyy") + @"\Dia-" + DateTime.Now.Day.ToString("00")
                        + @"\Filial-" + lacuna.nLojaNFCe.ToString("00") + @"\Inutilizados";

                // When exportBox is true the caixa is appended to the file name, e.g. caixa 12
                // gives "-InutNFe.xml.012". Otherwise the name ends with a bare dot.
                string cBoxSaved = exportBox ? Convert.ToInt32(lacuna.nCaixa).ToString("000") : "";

                EvneNex.Util.SalvarXML(result.Xml, pathStorage + @"\NFe" + result.Response.infInut.nProt + "-InutNFe.xml." + cBoxSaved);

                return true;
            }
            catch (Exception)
            {
                // The rethrow keeps the stack trace for the caller's catch.
                throw;
            }
        }

        /// <summary>
        /// This checkbox adds DistinguirEntradasSaidas to the filters when ticked and removes it
        /// when unticked. The handlers below do the same for their own TipoProcessamento.
        /// </summary>
        private void chkProcStatusRej_CheckedChanged(object sender, EventArgs e) { if (chkProcStatusRej.Checked) filtros.listaProcessamentos.Add(TipoProcessamento.RegStatusRejeitado); else filtros.listaProcessamentos.Remove(TipoProcessamento.RegStatusRejeitado); }

        private void chkProcDivXMLEmpresa_CheckedChanged(object sender, EventArgs e) { if (chkProcDivXMLEmpresa.Checked) filtros.listaProcessamentos.Add(TipoProcessamento.DivergenciaXMLEmpresa); else filtros.listaProcessamentos.Remove(TipoProcessamento.DivergenciaXMLEmpresa); }

        /// <summary>
        /// This handler does not read Checked, so any change of state shows grpInut.
        /// </summary>
        private void optInut_CheckedChanged(object sender, EventArgs e)
        {
            grpInut.Visible = true;
            dtgLoteChaves.Visible = false;
        }

        /// <summary>
        /// Like optInut, this handler ignores Checked and shows the key grid on any change of
        /// state.
        /// </summary>
        private void optPendente_CheckedChanged(object sender, EventArgs e)
        {
            grpInut.Visible = false;
            dtgLoteChaves.Visible = true;
        }

        private void chkProcRVSemNFCe_CheckedChanged(object sender, EventArgs e) { if (chkProcRVSemNFCe.Checked) filtros.listaProcessamentos.Add(TipoProcessamento.RVSemRelacionamentoNFCe); else filtros.listaProcessamentos.Remove(TipoProcessamento.RVSemRelacionamentoNFCe); }

        private void chkProcDuplicidade_CheckedChanged(object sender, EventArgs e) { if (chkProcDuplicidade.Checked) filtros.listaProcessamentos.Add(TipoProcessamento.CorrigRegistroDuplicado); else filtros.listaProcessamentos.Remove(TipoProcessamento.CorrigRegistroDuplicado); }

        private void chkProcDataIncorreta_CheckedChanged(object sender, EventArgs e) { if (chkProcDataIncorreta.Checked) filtros.listaProcessamentos.Add(TipoProcessamento.CorrigDataIncorreta); else filtros.listaProcessamentos.Remove(TipoProcessamento.CorrigDataIncorreta); }

        private void chkRemoverInut_CheckedChanged(object sender, EventArgs e)
        {
            if (chkRemoverInut.Checked)
            {
                this.grpdataInut.Visible = true;
            }
            else
            {
                this.grpdataInut.Visible = false;
            }
        }

        #region Desenvolvimento da Janela de Contratos
        private void btnConsContrato_Click(object sender, EventArgs e)
        {

        }

        private void btnAtivarContrato_Click(object sender, EventArgs e)
        {

        }
        #endregion

        private void btnIncluirLoja_Click(object sender, EventArgs e)
        {

        }

        private void btnEditarLoja_Click(object sender, EventArgs e)
        {

        }

        private void btnTransfLoja_Click(object sender, EventArgs e)
        {

        }

        private void btnDelLoja_Click(object sender, EventArgs e)
        {

        }

        private void btnConsultarLoja_Click(object sender, EventArgs e)
        {

        }

        private void btnincluirCaixa_Click(object sender, EventArgs e)
        {

        }

        private void btnEditarCaixa_Click(object sender, EventArgs e)
        {

        }

        private void btnExcluirCaixa_Click(object sender, EventArgs e)
        {

        }

        private void btnQrCode_Click(object sender, EventArgs e)
        {

        }

        private void button6_Click_2(object sender, EventArgs e)
        {

        }

        private void btnInfoCaixa_Click(object sender, EventArgs e)
        {

        }

        private void button7_Click_1(object sender, EventArgs e)
        {

        }
        private void btnIncluirPedido_Click(object sender, EventArgs e)
        {

        }

        private void btnInfoPedido_Click(object sender, EventArgs e)
        {

        }

        private void btnConfirmarPedido_Click(object sender, EventArgs e)
        {

        }

        private void btnPedidoCancelar_Click(object sender, EventArgs e)
        {

        }
        private void btnTransacaoEstorno_Click(object sender, EventArgs e)
        {

        }

        private void btnInfoTrans_Click(object sender, EventArgs e)
        {

        }

        private void button11_Click_1(object sender, EventArgs e)
        {

        }

        private void btnLiquidaCliente_Click(object sender, EventArgs e)
        {

        }

        private void button13_Click_1(object sender, EventArgs e)
        {

        }

        private void btnLiquidaLote_Click(object sender, EventArgs e)
        {

        }

    }
}
