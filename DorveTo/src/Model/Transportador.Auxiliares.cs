/*
 * Helpers for the partial Transportador class that turn an NF-e/NFC-e XML document and its file
 * data into stored values: a status code from the SEFAZ cStat, the layout version and total, the
 * recipient document, the emission date-time and a table name resolved through wsLinear_arqs. A
 * reflection-based object dump supports logging. Most helpers catch exceptions and fall back to a
 * default value instead of throwing.
 */
using System;
using EvneNex.Entities.Vendas;
using DorveTo.Controllers;
using System.Data;
using EvneNex;
using RenveLio;
using VelleTo;
using TaltaBex;
using EvneNex.Model;
using System.Xml;
using System.Data.SqlClient;
using System.Reflection;
using MideZo.Models;
using CyviVia;
using EvneNex.Entities;
using System.Transactions;
using System.Windows.Forms;

namespace DorveTo.Model
{
    public partial class Transportador
    {
        /// <summary>
        /// Retorna texto formatado que apresenta o valor de cada propriedade do objeto informado como parâmetro
        /// </summary>
        /// <param name="objeto">Objeto a ser analisado e apresentado.</param>
        /// <returns>String formanatada com os valores apresentados a partir do objeto.</returns>
        private string ObjetoTexto(object objeto)
        {
            // Stays empty until the type name is written, so a null objeto makes GetType throw and
            // the result holds only the error text.
            string sMensagem = "";
            try
            {
                sMensagem = $"Valores do objeto {objeto.GetType().Name} :";
                foreach (PropertyInfo property in objeto.GetType().GetProperties())
                {
                    // An indexed property throws here without index arguments, so the loop ends
                    // and the catch returns the text built so far plus the error message.
                    var value = property.GetValue(objeto);
                    if (value == null)
                        value = "null";
                    sMensagem += $" | {property.Name} - {value.ToString()}";
                }
                return sMensagem;
            }
            catch (Exception ex)
            {
                return sMensagem += $" Erro ao obter valores do objeto : {ex.Message}";
            }
        }

        /// <summary>
        /// Retorna o código para status do processamento tomando como entrada o retorno do processamento pelo SEFAZ.
        /// </summary>
        /// <param name="cStat">Status retornado pelo SEFAZ.</param>
        /// <returns>Status que deve ser gravado na tabela do WsLinear.</returns>
        private int RetornarStatusArquivo(int cStat)
        {
            // 100 and 150 are tested first so they map to 1 before the broader <=200 rule can map
            // them to 9. For example, 110 gives 9, 204 gives 5 and 9005 gives 3.
            if (cStat.In(new int[] { 100, 150 }))//Lote Processado com Sucesso - Autorizada
                return 1;
            else if (cStat <= 200 || cStat.In(new[] { 9001, 9007, 9008, 9009, 9010, 9011, 
                                                    9012, 9013, 9014, 9015, 9016, 9017, 9018, 9019, 9020, 9021, 9022 }))
                return 9;
            else if (cStat == 9005)//Erro de comunicação
                return 3;
            else
                return 5;
        }

        /// <summary>
        /// LayoutNFCe comes from the versao attribute of infNFe, and a missing node or attribute
        /// throws out of this method. vlrNFCe is only overwritten for versions 3.10 and 4.00 and
        /// otherwise keeps the caller's value.
        /// </summary>
        private void RetornarLayoutNFCe(XmlDocument xmlDoc, ref decimal vlrNFCe, out string LayoutNFCe)
        {
            LayoutNFCe = xmlDoc.SelectSingleNode("//*[local-name()='infNFe']").Attributes["versao"].Value;
            if (LayoutNFCe == "3.10")
            {
                vlrNFCe = Convert.ToDecimal(Util.gVgPt(xmlDoc.SelectSingleNode("//*[local-name()='ICMSTot']/*[local-name()='vNF']").InnerText, true));
            }
            if (LayoutNFCe == "4.00")
            {
                vlrNFCe = Convert.ToDecimal(Util.gVgPt(xmlDoc.SelectSingleNode("//*[local-name()='ICMSTot']/*[local-name()='vNF']").InnerText, true));
            }
        }

        private void RetornarNomeTabelaWSLinearArqs(TranspFileAsJSonController.DadosArquivo Arquivo, ref wsLinear_arqs WsArqs)
        {
            try
            {
                // If WsArqs.data doesn't convert, the catch builds a date from the file name
                // instead.
                WsArqs.NomeTabela = WsArqs.CriarTabelaWsLinear(Convert.ToDateTime(WsArqs.data));
            }
            catch (Exception)
            {
                // Day is fixed at 01, followed by characters 7–8 and then 5–6 of NomeArq, so a
                // name with "2403" at index 5 yields "01/03/24". If this also fails, the exception
                // propagates after the finally block logs.
                WsArqs.NomeTabela = WsArqs.CriarTabelaWsLinear(Convert.ToDateTime("01/" + Arquivo.NomeArq.Substring(7, 2) + "/" + Arquivo.NomeArq.Substring(5, 2)));
            }
            finally
            {
                Util.CriarLog($"WSArqs NomeTabela = {WsArqs.NomeTabela} / Loja: {Convert.ToInt32(Arquivo.Loja).ToString()} / Chave: {WsArqs.ChaveNFe}", "Transportador");
            }
        }

        private string RetornarCpfCnpj(XmlDocument xmlDoc)
        {
            try
            {
                // Takes the first child of the first dest element, whatever its tag. With no dest
                // element or no children, the null Item throws and "" is returned.
                return xmlDoc.GetElementsByTagName("dest").Item(0).ChildNodes.Item(0).InnerText;
            }
            catch
            {
                return "";
            }
        }

        private DateTime RetornarDataHora(XmlDocument xmlDoc, TranspFileAsJSonController.DadosArquivo Arquivo)
        {
            string dataHora_temp = "";
            string data = "";
            string hora = "";
            try
            {
                // A dhEmi shaped like yyyy-MM-ddTHH:mm:ss±hh:mm gives the date from characters 0–9
                // and the time from characters 11–18.
                var infNFe = xmlDoc.SelectSingleNode("//*[local-name()='ide']/*[local-name()='dhEmi']");
                data = infNFe.InnerText.Substring(0, 10);
                hora = infNFe.InnerText.Substring(11, 8);
            }
            catch
            {
                data = "";
                hora = "";
            }
            try
            {
                // The date comes from dhEmi first, then from the first ten characters of
                // Arquivo.DataXml, and finally from today. A null DataXml throws on Trim and lands
                // in the catch, which uses today.
                if (data.Trim() != "" && Util.IsDate(data.Trim()))
                    dataHora_temp = Convert.ToDateTime(data.Trim()).ToString("yyyy-MM-dd");
                else if (Arquivo.DataXml.Trim() != null && Arquivo.DataXml.Trim() != "" && Util.IsDate(Arquivo.DataXml.Trim().Substring(0, 10)))
                    dataHora_temp = Convert.ToDateTime(Arquivo.DataXml).ToString("yyyy-MM-dd");
                else //Para casos que está retornando vazio
                    dataHora_temp = DateTime.Now.ToString("yyyy-MM-dd");
            }
            catch
            {
                dataHora_temp = DateTime.Now.ToString("yyyy-MM-dd");
            }
            try
            {
                // Without a dhEmi time, the time is taken from DataXml, and the current time is
                // used if that conversion fails.
                if (hora == "")
                    dataHora_temp = $"{dataHora_temp} {Convert.ToDateTime(Arquivo.DataXml).ToString("HH:mm:ss")}";
                else
                    dataHora_temp += $" {hora}";
            }
            catch (Exception)
            {
                dataHora_temp += $" {DateTime.Now.ToString("HH:mm:ss")}";
            }

            // This conversion is not guarded, so an unparsable time taken from dhEmi still throws
            // to the caller.
            return Convert.ToDateTime(dataHora_temp);
        }
    }
}
