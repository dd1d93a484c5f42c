using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security;
using System.Text;
using System.Windows.Forms;
using CydeRo.Services;
using EvneNex;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex.Model.DTOs;
using EvneNex.Services;
using MySql.Data.MySqlClient;

namespace CydeRo.Model
{
    /// <summary>
    /// Sequência de numeração das NFC-e de uma filial: inutiliza no serviço WSLinear os saltos
    /// abertos, monta o fechamento dos saltos do mês e guarda a lista de saltos em cache.
    /// </summary>
    public static class clsWSNFCe
    {
        /// <summary>
        /// Pede ao serviço a inutilização de cada salto aberto do caixa que caiu no dia da data (o
        /// dia da última NFC-e do caixa antes do salto; o primeiro do mês, se o salto abre o mês):
        /// InutilizarSalto chama um dia de cada vez, e cada salto vai ao serviço uma vez.
        /// </summary>
        public static void ProcessarFalhaSequencia(int loja, string data, int caixa, int tipo)
        {
            DateTime dia = Convert.ToDateTime(data);
            var servico = new WSProcessosService(new WebRequestService());
            foreach (WSLacuna lacuna in new InutilizacaoService().PesquisarSaltosNumeracao(loja, dia).Where(l => l.nCaixa == caixa && string.IsNullOrEmpty(l.protocolo) && DiaDoSalto(l, dia) == dia))
            {
                servico.InutilizarFaixaXML(new InutilizacaoDto
                {
                    Caixa = lacuna.nCaixa,
                    Loja = lacuna.nLojaNFCe,
                    SerieNFCe = lacuna.iSerieNFCe.ToString(),
                    NumINI = lacuna.lNumNFCeIni,
                    NumFIM = lacuna.lNumNFCeFin,
                    Data = dia,
                    MotivoInut = ""
                });
            }
        }

        private static DateTime DiaDoSalto(WSLacuna lacuna, DateTime dia)
        {
            using (var conn = (MySqlConnection)DBHelper.ConexaoBD())
            using (var cmd = new MySqlCommand("select max(data) from " + NomesTabelaService.TabelaWsArqs(dia) +
                                              " where loja = @loja and caixa = @caixa and serie = @serie and num_nfce < @inicio", conn))
            {
                cmd.Parameters.AddWithValue("@loja", lacuna.nLojaNFCe);
                cmd.Parameters.AddWithValue("@caixa", lacuna.nCaixa);
                cmd.Parameters.AddWithValue("@serie", lacuna.iSerieNFCe);
                cmd.Parameters.AddWithValue("@inicio", lacuna.lNumNFCeIni);
                return cmd.ExecuteScalar() is DateTime anterior ? anterior.Date : new DateTime(dia.Year, dia.Month, 1);
            }
        }

        /// <summary>
        /// Faixas inutilizadas no mês (cydero_fxinut) e a mesma lista em
        /// pathStorage\FechamentoSalto.xlsx.
        /// </summary>
        public static DataSet GetFechamentoSalto(int tipoFechamento, DateTime mes, string pathStorage)
        {
            var tabela = new DataTable("FechamentoSalto");
            using (var conn = (MySqlConnection)DBHelper.ConexaoBD())
            using (var cmd = new MySqlCommand("select Data, Filial, Caixa, Serie, NumINI, NumFIM, nProt from cydero_fxinut" +
                                              " where Data between @inicio and @fim order by Filial, Caixa, Serie, NumINI", conn))
            {
                cmd.Parameters.AddWithValue("@inicio", new DateTime(mes.Year, mes.Month, 1));
                cmd.Parameters.AddWithValue("@fim", new DateTime(mes.Year, mes.Month, 1).AddMonths(1).AddDays(-1));
                new MySqlDataAdapter(cmd).Fill(tabela);
            }

            var ds = new DataSet("Fechamento");
            ds.Tables.Add(tabela);

            // The caller copies the sheet from pathStorage + "\\FechamentoSalto.xlsx": an empty
            // pathStorage (both Inutilização screens pass one) is the root of the drive.
            if (!string.IsNullOrEmpty(pathStorage)) Directory.CreateDirectory(pathStorage);
            Directory.CreateDirectory(Path.Combine(Application.StartupPath, "Report"));
            SalvarPlanilha(tabela, pathStorage + "\\FechamentoSalto.xlsx");
            return ds;
        }

        /// <summary>
        /// Recalcula os saltos da filial no mês e os guarda no cache de saltos.
        /// </summary>
        public static void GerenciarSequenciaNFCe(int loja, string data)
        {
            DateTime mes = Convert.ToDateTime(data);
            var servico = new InutilizacaoService();
            servico.SalvarSaltosNoCache(loja, mes, servico.PesquisarSaltosNumeracao(loja, mes));
        }

        // Planilha de uma aba (Office Open XML), textos em linha.
        private static void SalvarPlanilha(DataTable tabela, string arquivo)
        {
            var linhas = new StringBuilder();
            var todas = new List<IEnumerable<object>> { tabela.Columns.Cast<DataColumn>().Select(c => (object)c.ColumnName) };
            todas.AddRange(tabela.Rows.Cast<DataRow>().Select(r => r.ItemArray.AsEnumerable()));
            int n = 1;
            foreach (var linha in todas)
                linhas.Append("<row r=\"" + n++ + "\">" + string.Concat(linha.Select(v => "<c t=\"inlineStr\"><is><t>" + SecurityElement.Escape(Convert.ToString(v)) + "</t></is></c>")) + "</row>");

            var partes = new Dictionary<string, string>
            {
                ["[Content_Types].xml"] = "<?xml version=\"1.0\" encoding=\"UTF-8\"?><Types xmlns=\"http://schemas.openxmlformats.org/package/2006/content-types\"><Default Extension=\"rels\" ContentType=\"application/vnd.openxmlformats-package.relationships+xml\"/><Default Extension=\"xml\" ContentType=\"application/xml\"/><Override PartName=\"/xl/workbook.xml\" ContentType=\"application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml\"/><Override PartName=\"/xl/worksheets/sheet1.xml\" ContentType=\"application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml\"/></Types>",
                ["_rels/.rels"] = "<?xml version=\"1.0\" encoding=\"UTF-8\"?><Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\"><Relationship Id=\"rId1\" Type=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument\" Target=\"xl/workbook.xml\"/></Relationships>",
                ["xl/workbook.xml"] = "<?xml version=\"1.0\" encoding=\"UTF-8\"?><workbook xmlns=\"http://schemas.openxmlformats.org/spreadsheetml/2006/main\" xmlns:r=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships\"><sheets><sheet name=\"FechamentoSalto\" sheetId=\"1\" r:id=\"rId1\"/></sheets></workbook>",
                ["xl/_rels/workbook.xml.rels"] = "<?xml version=\"1.0\" encoding=\"UTF-8\"?><Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\"><Relationship Id=\"rId1\" Type=\"http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet\" Target=\"worksheets/sheet1.xml\"/></Relationships>",
                ["xl/worksheets/sheet1.xml"] = "<?xml version=\"1.0\" encoding=\"UTF-8\"?><worksheet xmlns=\"http://schemas.openxmlformats.org/spreadsheetml/2006/main\"><sheetData>" + linhas + "</sheetData></worksheet>"
            };

            if (File.Exists(arquivo)) File.Delete(arquivo);
            using (ZipArchive zip = ZipFile.Open(arquivo, ZipArchiveMode.Create))
                foreach (var parte in partes)
                    using (var escritor = new StreamWriter(zip.CreateEntry(parte.Key).Open(), new UTF8Encoding(false)))
                        escritor.Write(parte.Value);
        }
    }
}
