/*
 * Selects WS linear rows of the store that belong to type-3 registers, have tipo_arq 2 or 3 and
 * status_arq 5, optionally narrowed by a filter, and tries to resubmit each one. Each row passes
 * through a chain of rejection-code checks: codes that forbid processing, codes that may cause
 * improper consumption, codes not open to automatic treatment, and retry limits. The first check
 * that fails records a divergence and skips the row. Rows that pass have their XML rebuilt by
 * MonitorNFCe.RecriarXML, are checked for NCM/CEST/GTIN and for totals, and are handed to
 * ManutencaoRegistros.RecriarContPend; a failed rebuild or check is recorded as a divergence. The
 * method returns true unless an error outside the row loop is logged and rethrown.
 */
using System;
using System.Data;
using TaltaBex;
using VelleTo;
using EvneNex.Services;
using System.Linq;
using EvneNex.Model;
using EvneNex.DB;

namespace DorveTo.Model.Processamentos
{
    /// <summary>
    /// Classe que realiza o processamento de registros com Status Rejeitado
    /// </summary>
    public class RegStatusRejeitado
    {
        /// <summary>
        /// Recreated at the start of each Executar call, bound to that run's logger.
        /// </summary>
        private ManutencaoRegistros _manutencaoRegistros;

        /// <summary>
        /// Log format passed to the Logger opened in Executar; the default is text.
        /// </summary>
        private TipoLog _tipoLog = TipoLog.texto;

        public RegStatusRejeitado(TipoLog tipoLog = TipoLog.texto)
        {
            _tipoLog = tipoLog;
        }

        /// <summary>
        /// Método que realiza o processamento de registros com status rejeitado
        /// </summary>
        /// <param name="procDados"></param>
        /// <param name="processarRejMaximaPermitida"></param>
        public bool Executar(ProcessamentoDados procDados, bool processarRejMaximaPermitida = false)
        {
            var csql = "";
            var ccNomeArq = "";
            var ccProt = "";
            int tpArq;
            int rejeicao;
            // QtdRej is the row's stored rejection count, compared against
            // clsGeral.QtdMaxRejeicoes in the retry-limit checks.
            int QtdRej = 0;
            var caixa = 0;
            var codRejeicao = 0;
            // Ensures TrataErrosContingencia.ProcessarValidacaoNCM_CEST_GTIN runs at most once per
            // Executar call, using the rejection code of the first row that gets that far.
            var processadoTratativaImpostoZerados = false;


            var recriar = new clsRecriar();
            var valiXml = new ProcessamentosNFCe();

            using (Logger _logger = new Logger("Processamento de Registros Status Rejeitado", _tipoLog))
            {
                // One connection serves the parameter reads and the main query for the whole run
                // and is disposed when the method exits.
                using (var conexao1 = DBHelper.ConexaoBD(BancoConexao.Venda))
                {
                    try
                    {
                        _manutencaoRegistros = new ManutencaoRegistros(_logger);

                        // The environment value is read from the parametro key
                        // PDV_NFCE_TIPO_AMBIENTE and converted to Int16; a non-numeric value
                        // throws into the outer catch.
                        var nfceService = new VelleTo.clsNFCe(new SefazService(Convert.ToInt16(DBHelper.LerNome("parametro", $"pr_chave = 'PDV_NFCE_TIPO_AMBIENTE'", "pr_valor", "N", "", "", conexao1)), 65));

                        var emp = Empresa.LocalizarPorCodigo(procDados.Loja);

                        // The layout version is read for the store's company; when empty, "4.00"
                        // is used and later passed to RecriarXML.
                        string medida = DBHelper.LerNome("parametro", $"empresa = {Convert.ToString(emp.Emp_Codigo)} and pr_chave = 'PDV_NFCE_VERSAO_LAYOUT'", "pr_valor", "C", "", "", conexao1);
                        if (String.IsNullOrEmpty(medida))
                        {
                            medida = "4.00";
                        }

                        // Base directory where the rebuilt XML is loaded from and where the
                        // temporary file is deleted after each row.
                        string cdiretorioXML = clsGeralBM.RetornaDiretorioBaseINI();
                        var cXML = "";
                        var ccProtInutiliza = "";

                        // Returns the fields later read from each row, including the rejection
                        // code (wscstat), the count (qtdrej) and the access key used to build the
                        // file name.
                        csql = "select ws.id,ws.data,ws.NomeArq,ws.caixa,ws.rv,ws.num_nfce,ws.serie,ws.loja,ws.tipo_arq,ws.status_arq,ws.chaveNFe,ws.WsNProt_trans,ws.wscstat, ws.qtdrej, ws.vlrNFCe, ws.cod_mod from " + procDados.TabelaWSLinearArqs + " ws ";
                        csql += "inner join cadecf on ws.loja = cadecf.filial and ws.caixa = cadecf.caixa ";
                        csql += "WHERE ws.loja = " + procDados.Loja.ToString() + " ";
                        csql += "and cadecf.tipo = 3 and ws.tipo_arq in(2,3) and ws.status_arq = 5";
                        // The filter text is appended verbatim, so it must begin with its own
                        // connector; a null filter passes this test and appends nothing.
                        if (procDados.filtros != null && procDados.filtros.csqlFiltroWS != "")
                        {
                            csql += procDados.filtros.csqlFiltroWS;
                        }

                        var rs = BaseModel.ExecutaQueryDT(csql, conexao1);

                        // A null or empty result returns true without doing anything.
                        if (rs != null)
                        {
                            if (rs.Rows.Count > 0)
                            {
                                foreach (DataRow rw in rs.Rows)
                                {
                                    try
                                    {

                                        // Cleared per row, so a row that fails before its name is
                                        // built doesn't delete the previous row's file in the
                                        // cleanup below.
                                        ccNomeArq = "";
                                        ccProt = "";

                                        // rejeicao and codRejeicao both hold wscstat; the first
                                        // three checks use codRejeicao and the later ones use
                                        // rejeicao.
                                        rejeicao = Convert.ToInt32(rw["wscstat"]);

                                        tpArq = Convert.ToInt32(rw["tipo_arq"]);
                                        var status = Convert.ToInt32(rw["status_arq"]);
                                        QtdRej = Convert.ToInt32(rw["QtdRej"]);
                                        int loja = Convert.ToInt32(rw["loja"]);
                                        caixa = Convert.ToInt32(rw["caixa"]);
                                        var chaveAcesso = rw["chaveNFe"].ToString();
                                        codRejeicao = Convert.ToInt32(rw["wscstat"]);

                                        // tipo_arq 3 gives "NFe<key>-Pendente.xml.NNN"; any other
                                        // value (2, given the query) gives "-ContOff.xml.NNN".
                                        // Register 12, for example, gives the suffix ".012".
                                        if (tpArq == 3)
                                            ccNomeArq = "NFe" + chaveAcesso + "-" + "Pendente.xml" + "." + caixa.ToString("000");
                                        else
                                            ccNomeArq = "NFe" + chaveAcesso + "-" + "ContOff.xml" + "." + caixa.ToString("000");


                                        // Passed by reference to RecriarXML, which may change it.
                                        // The existence check uses the returned path, while the
                                        // load below reads cdiretorioXML\ccNomeArq.
                                        cXML = cdiretorioXML + "\\" + ccNomeArq;
                                        // The checks run in this order, and the first one that
                                        // fails records a divergence and skips the row.
                                        if (clsGeralBM.Validar_CodRejeicaoNaoPermiteProcessar(codRejeicao))
                                        {
                                            _manutencaoRegistros.InserirRegistroDivergencia(procDados, idWSLinear: 0, loja: Convert.ToInt32(rw["Loja"]), caixa: Convert.ToInt32(rw["caixa"]),
                                           serie: Convert.ToInt32(rw["serie"]), data: Convert.ToDateTime(rw["data"]), cupomFiscal: Convert.ToInt64(rw["num_nfce"]), rv: rw["rv"].ToString(), tipo: (int)TipoProcessamento.RegStatusRejeitado,
                                           motivo: $"Código de Rejeição {codRejeicao} não permite processamento", vlrFin: 0);
                                            continue;
                                        }

                                        EvneNex.Util.CriarLog($"Validando rejeicao causa consumo indevido para código de rejeição cstat {codRejeicao}", nomeClasse: "RegStatusRejeitado", "Executar");

                                        if (clsGeralBM.Validar_CodRejeicaoConsumoIndevido(codRejeicao))
                                        {
                                            EvneNex.Util.CriarLog($"Consumo indevido = true para cstat {codRejeicao} - Cancelando Processamento", nomeClasse: "RegStatusRejeitado", "Executar");
                                            _manutencaoRegistros.InserirRegistroDivergencia(procDados, idWSLinear: 0, loja: Convert.ToInt32(rw["Loja"]), caixa: Convert.ToInt32(rw["caixa"]),
                                           serie: Convert.ToInt32(rw["serie"]), data: Convert.ToDateTime(rw["data"]), cupomFiscal: Convert.ToInt64(rw["num_nfce"]), rv: rw["rv"].ToString(), tipo: (int)TipoProcessamento.RegStatusRejeitado,
                                           motivo: $"Código de Rejeição {codRejeicao} pode causar consumo indevido", vlrFin: 0);
                                            continue;
                                        }
                                        EvneNex.Util.CriarLog($"Consumo indevido = false para cstat {codRejeicao}", nomeClasse: "RegStatusRejeitado", "Executar");
                                        // Rejections the contingency handler doesn't accept for
                                        // automatic treatment are left for manual processing.
                                        if (TrataErrosContingencia.Validar_CodRejeicao(rejeicao) == false)
                                        {
                                            _manutencaoRegistros.InserirRegistroDivergencia(procDados, idWSLinear: 0, loja: Convert.ToInt32(rw["Loja"]), caixa: Convert.ToInt32(rw["caixa"]),
                                            serie: Convert.ToInt32(rw["serie"]), data: Convert.ToDateTime(rw["data"]), cupomFiscal: Convert.ToInt64(rw["num_nfce"]), rv: rw["rv"].ToString(), tipo: (int)TipoProcessamento.RegStatusRejeitado,
                                            motivo: "Rejeição não permite tratamento automático, processe o arquivo manualmente.", vlrFin: 0);
                                            continue;
                                        }

                                        // With the flag on, codes in the listed set are never
                                        // limited by count. Any other code is skipped once QtdRej
                                        // exceeds clsGeral.QtdMaxRejeicoes; for example, 539 with
                                        // QtdRej 1 is skipped only if the maximum is 0.
                                        if (processarRejMaximaPermitida)
                                        {
                                            if (!rejeicao.In(0, 203, 217, 230, 464, 611, 778, 781, 806, 884, 960, 999, 9001, 9003, 9005, 9006, 9007, 9008, 9009, 9010, 9011, 9012, 9013, 9014, 9015, 9016, 9017, 9018, 9019, 9020, 9021, 9022, 9999) && QtdRej > clsGeral.QtdMaxRejeicoes)
                                            {
                                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, idWSLinear: 0, loja: Convert.ToInt32(rw["Loja"]), caixa: Convert.ToInt32(rw["caixa"]),
                                                serie: Convert.ToInt32(rw["serie"]), data: Convert.ToDateTime(rw["data"]), cupomFiscal: Convert.ToInt64(rw["num_nfce"]), rv: rw["rv"].ToString(), tipo: (int)TipoProcessamento.RegStatusRejeitado,
                                                motivo: "Número máximo de rejeições atingido, processe o arquivo manualmente.", vlrFin: 0);
                                                continue;
                                            }
                                        }
                                        else if (rejeicao == 539 && QtdRej >= 1)
                                        {
                                            _manutencaoRegistros.InserirRegistroDivergencia(procDados, idWSLinear: 0, loja: Convert.ToInt32(rw["Loja"]), caixa: Convert.ToInt32(rw["caixa"]),
                                            serie: Convert.ToInt32(rw["serie"]), data: Convert.ToDateTime(rw["data"]), cupomFiscal: Convert.ToInt64(rw["num_nfce"]), rv: rw["rv"].ToString(), tipo: (int)TipoProcessamento.RegStatusRejeitado,
                                            motivo: "Rejeição 539 já ocorreu 3 vezes. Processamento encerrado para evitar consumo indevido (erro 656).", vlrFin: 0);
                                            continue;
                                        }
                                        else if (rejeicao < 999 && rejeicao != 0 && QtdRej > clsGeral.QtdMaxRejeicoes)
                                        {
                                            _manutencaoRegistros.InserirRegistroDivergencia(procDados, idWSLinear: 0, loja: Convert.ToInt32(rw["Loja"]), caixa: Convert.ToInt32(rw["caixa"]),
                                            serie: Convert.ToInt32(rw["serie"]), data: Convert.ToDateTime(rw["data"]), cupomFiscal: Convert.ToInt64(rw["num_nfce"]), rv: rw["rv"].ToString(), tipo: (int)TipoProcessamento.RegStatusRejeitado,
                                            motivo: "Número máximo de rejeições atingido, processe o arquivo manualmente.", vlrFin: 0);
                                            continue;
                                        }

                                        // Both conditions are needed: RecriarXML must report
                                        // success and the file must exist at the path it returned.
                                        if (MonitorNFCe.RecriarXML(Convert.ToInt32(rw["caixa"]), Convert.ToInt32(rw["Loja"]), Convert.ToInt32(rw["serie"]), Convert.ToInt64(rw["num_nfce"]), rw["chaveNFe"].ToString(), medida, Convert.ToInt16(rw["tipo_arq"]), ref ccProtInutiliza, Convert.ToInt64(rw["rv"]), Convert.ToDateTime(rw["data"]).ToString("yyyy-MM-dd"), "", Convert.ToInt64(rw["id"]), ref cXML) && System.IO.File.Exists(cXML))
                                        {
                                            var xdocTemp = new System.Xml.XmlDocument();
                                            // Both declaration forms are stripped and the text is
                                            // reloaded, so FirstChild is the root element and not
                                            // the declaration when the totals are checked.
                                            xdocTemp.Load($@"{cdiretorioXML}\{ccNomeArq}"); ;
                                            var xmlNfceProc = xdocTemp.InnerXml;
                                            xmlNfceProc = xmlNfceProc.Replace(@"<?xml version=""1.0"" encoding=""utf-8""?>", "");
                                            xmlNfceProc = xmlNfceProc.Replace("<?xml version=\"1.0\"?>", "");
                                            xdocTemp.LoadXml(xmlNfceProc);
                                            if (!processadoTratativaImpostoZerados)
                                            {
                                                TrataErrosContingencia.ProcessarValidacaoNCM_CEST_GTIN(rejeicao.ToString(), Convert.ToInt32(rw["Loja"]));
                                                processadoTratativaImpostoZerados = true;
                                            }

                                            // Rows failing the NCM/CEST/GTIN validation for this
                                            // rejection are recorded as divergences and not
                                            // resubmitted.
                                            if (valiXml.ValidarXML_NCM_CEST_GTIN(rejeicao, xdocTemp.InnerXml, Convert.ToInt32(rw["Loja"])))
                                            {
                                                if (ProcessamentosNFCe.ValidarTotaisNFCe(xdocTemp.FirstChild.InnerXml))
                                                {
                                                    _logger.CriarLog($"Contingencia/Pendente com status rejeitado {rw["loja"]} Data {rw["data"]}, dados: caixa = {rw["caixa"]} and serie = {rw["serie"]} and num_cfe = {rw["num_nfce"]}", false, false);
                                                    // The whole data row is handed on, so
                                                    // RecriarContPend reads its own fields from it.
                                                    _manutencaoRegistros.RecriarContPend(procDados, tpArq, rw, (int)TipoProcessamento.RegStatusRejeitado);
                                                }
                                                else
                                                {
                                                    _manutencaoRegistros.InserirRegistroDivergencia(procDados, idWSLinear: 0, loja: Convert.ToInt32(rw["Loja"]), caixa: Convert.ToInt32(rw["caixa"]),
                                               serie: Convert.ToInt32(rw["serie"]), data: Convert.ToDateTime(rw["data"]), cupomFiscal: Convert.ToInt64(rw["num_nfce"]), rv: rw["rv"].ToString(), tipo: (int)TipoProcessamento.RegStatusRejeitado,
                                               motivo: "Não foi possível recriar o arquivo, há divergência nos valores de totalização.", vlrFin: 0);
                                                }
                                            }
                                            else
                                            {
                                                _manutencaoRegistros.InserirRegistroDivergencia(procDados, idWSLinear: 0, loja: Convert.ToInt32(rw["Loja"]), caixa: Convert.ToInt32(rw["caixa"]),
                                           serie: Convert.ToInt32(rw["serie"]), data: Convert.ToDateTime(rw["data"]), cupomFiscal: Convert.ToInt64(rw["num_nfce"]), rv: rw["rv"].ToString(), tipo: (int)TipoProcessamento.RegStatusRejeitado,
                                           motivo: "Existem itens com NCM/CEST/GTIN inválido. Não será possível processar o registro", vlrFin: 0);
                                            }
                                        }
                                        else
                                        {
                                            _manutencaoRegistros.InserirRegistroDivergencia(procDados, idWSLinear: 0, loja: Convert.ToInt32(rw["Loja"]), caixa: Convert.ToInt32(rw["caixa"]),
                                       serie: Convert.ToInt32(rw["serie"]), data: Convert.ToDateTime(rw["data"]), cupomFiscal: Convert.ToInt64(rw["num_nfce"]), rv: rw["rv"].ToString(), tipo: (int)TipoProcessamento.RegStatusRejeitado,
                                       motivo: "Não foi possível recriar o arquivo, verifique se existe o registro nas tabelas de venda.", vlrFin: 0);

                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // A failure on one row is only logged, with no divergence
                                        // record; the cleanup and pause below still run for it.
                                        _logger.CriarLog($"Falha ao processar registro: {ex.Message} / {ex.StackTrace}", true, false, false);

                                    }
                                    //exclui o XML temporário
                                    if (System.IO.File.Exists(cdiretorioXML + @"\" + ccNomeArq))
                                    {
                                        System.IO.File.Delete($"{cdiretorioXML}\\{ccNomeArq}");
                                    }

                                    // Pauses 300 ms after each row that reaches this point.
                                    System.Threading.Thread.Sleep(300);
                                }
                                // Disposed only after a non-empty result has been looped over.
                                rs.Dispose();
                            }
                        }


                        return true;

                    }
                    catch (Exception ex)
                    {

                        // Errors outside the per-row handling are logged and passed to the caller,
                        // so false is never returned.
                        _logger.CriarLog($"Erro no processamento de registros com status rejeitado: {ex.Message} / {ex.StackTrace}", false);
                        throw;
                    }
                }
            }
        }
    }
}
