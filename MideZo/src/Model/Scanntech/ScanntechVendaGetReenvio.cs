using EvneNex.DB;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Runtime.Serialization;

namespace MideZo.Model.Scanntech
{
    /// <summary>
    /// One entry of the partner's resend list: a day, an optional register and the kind of data to
    /// resend.
    /// </summary>
    [DataContract]
    public class ScanntechVendaGetReenvio
    {
        const string VENDAS = "MOVIMIENTOS";
        const string FECHAMENTO = "CIERRES_DIARIOS";

        [DataMember(Name = "fecha")]
        public string Data { get; set; }
        [DataMember(Name = "codigoCaja")]
        public int? Caixa { get; set; }
        /// <summary>
        /// Yields 0 when codigoCaja is absent, and 0 means every register of the store for that
        /// day.
        /// </summary>
        public int Caixa_
        {
            get { return Caixa ?? 0; }
        }

        [DataMember(Name = "tipo")]
        public string Tipo { get; set; }

        public void ReenvioVendas(ScanntechConfig config)
        {
            GetReenvio(config, VENDAS);
        }
        public void ReenvioFechamento(ScanntechConfig config)
        {
            GetReenvio(config, FECHAMENTO);
        }

        private static string Escapar(string valor)
        {
            return valor?.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// For each active store, asks the partner which days must be resent and resets the local
        /// sale and closing records so they are rebuilt. The job and resend flags are raised only
        /// once, after all stores are processed, and all SQL shares one connection.
        /// </summary>
        private static void GetReenvio(ScanntechConfig config, string tipoConsulta)
        {
            try
            {
                var locais = ScanntechLocal.Ativos();
                var retornoSCT = new List<ScanntechVendaGetReenvio>();
                var query = "";

                // Flag que, caso seja true, indica que devem ser reenviadas as vendas do dia informado na lista 
                bool reenvioVendas = false;
                // Flag que, caso seja true, indica que devem ser reenviados os fechamentos do dia informado na lista 
                bool reenvioFechamento = false;

                using (var connection = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    foreach (var local in locais)
                    {
                        var url = "";
                        if (tipoConsulta == VENDAS)
                        {
                            url = ApiURL.ScanntechUrlGetReenvioVenda(config, local.CodigoLocalScanntech);
                        }
                        if (tipoConsulta == FECHAMENTO)
                        {
                            url = ApiURL.ScanntechUrlGetReenvioFechamento(config, local.CodigoLocalScanntech);
                        }

                        // Leaves the whole method when no URL is produced, so no store is
                        // processed and no flag is raised.
                        if (url == "")
                            return;

                        using (var httpResponse = Modules.Tarefas.HttpRequest.Request(url, "", Modules.Tarefas.HttpRequest.ScanntechHeaders(config), "GET"))
                        {
                            // A non-OK status skips that store only, and the loop continues with
                            // the next one.
                            if (httpResponse.StatusCode == HttpStatusCode.OK)
                            {
                                using (var dataStream = httpResponse.GetResponseStream())
                                {
                                    using (var reader = new StreamReader(dataStream))
                                    {
                                        string jsonResponse = reader.ReadToEnd();

                                        if (!string.IsNullOrWhiteSpace(jsonResponse))
                                        {
                                            var resultado = JsonConvert.DeserializeObject<List<ScanntechVendaGetReenvio>>(jsonResponse);

                                            if (resultado.Count > 0)
                                            {
                                                retornoSCT.AddRange(resultado);

                                                foreach (var p in resultado)
                                                {
                                                    // Items are handled by their own tipo, not by
                                                    // tipoConsulta, so one query can produce either kind
                                                    // of reset.
                                                    if (p.Tipo == VENDAS)
                                                    {
                                                        // Caso exista venda para ser reenviada, refaz a flag para que o fechamento também seja refeito e atualiza as informações de venda 
                                                        // e fechamento, para que o reenvio possa ocorrer da forma correta 
                                                        query = $@"update scanntech_venda_logs set msg_erro_venda = null, venda_transmitida = 0, fechamento_diario_transmitido = 0, jsonvenda = '' where data = '{Escapar(p.Data)}' and loja = '{local.CodigoLocalScanntech.ToString("000")}'";
                                                        // Store and register are compared as zero-padded
                                                        // text. For example, store 12 becomes "012" and
                                                        // register 7 becomes "007".
                                                        if (p.Caixa_ > 0)
                                                        {
                                                            query = query + " and caixa = '" + p.Caixa_.ToString("D3") + "'";
                                                        }
                                                        DBHelper.ExecutaInstrucaoSQL(query, false, connection);
                                                        reenvioVendas = true;

                                                        // Clearing the stored closings for that day makes
                                                        // the closing be regenerated along with the resent
                                                        // sales.
                                                        query = $@"delete from scanntech_fechamentos where data_fechamento = '{Escapar(p.Data)}' and filial = '{local.CodigoLocalScanntech.ToString("000")}'";
                                                        if (p.Caixa_ > 0)
                                                        {
                                                            query = query + " and caixa = '" + p.Caixa_.ToString("D3") + "'";
                                                        }
                                                        DBHelper.ExecutaInstrucaoSQL(query, false, connection);
                                                        reenvioFechamento = true;
                                                    }

                                                    // Only the closing flag is reset here; the sales of
                                                    // that day remain marked as transmitted.
                                                    if (p.Tipo == FECHAMENTO)
                                                    {
                                                        // Caso exista fechamento para ser reenviado, atualiza as informações de venda e fechamento, para que reenvio possa ocorrer da forma correta 
                                                        query = $@"update scanntech_venda_logs set msg_erro_diario = null, fechamento_diario_transmitido = 0 where data = '{Escapar(p.Data)}' and loja = '{local.CodigoLocalScanntech.ToString("000")}'";
                                                        if (p.Caixa_ > 0)
                                                        {
                                                            query = query + " and caixa = '" + p.Caixa_.ToString("D3") + "'";
                                                        }
                                                        DBHelper.ExecutaInstrucaoSQL(query, false, connection);

                                                        query = $@"delete from scanntech_fechamentos where data_fechamento = '{Escapar(p.Data)}' and filial = '{local.CodigoLocalScanntech.ToString("000")}'";
                                                        if (p.Caixa_ > 0)
                                                        {
                                                            query = query + " and caixa = '" + p.Caixa_.ToString("D3") + "'";
                                                        }
                                                        DBHelper.ExecutaInstrucaoSQL(query, false, connection);
                                                        reenvioFechamento = true;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // Caso tenha sido marcado para reenvio de vendas, o processamento será ajustado para execução imediata
                    if (reenvioVendas)
                    {
                        // Requests an immediate run of job 21 so the reset sales are sent without
                        // waiting for its schedule.
                        query = $@"update monitor_processamentos set execucao_imediata = 1 where id_processamento = 21";
                        DBHelper.ExecutaInstrucaoSQL(query, false, connection);
                    }

                    // Caso tenha sido marcado para reenvio de fechamento, realiza a atualização do log apontando que foram reenviados diários, 
                    // para que o aplicativo possa consultar e recuperar os diários das datas necessárias 
                    if (reenvioFechamento)
                    {
                        // Writes the constant row 1; "replace into" keeps it single regardless of
                        // how many days were reset.
                        query = $@"replace into scanntech_fechamentos_reenvio values (1)";
                        DBHelper.ExecutaInstrucaoSQL(query, false, connection);
                    }

                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }
    }

    public class ScanntechVendasException : Exception
    {
        public ScanntechVendasException(string message) : base(message)
        {
        }
    }
}
