/*
 * Stores regional price statistics in scanntech_precos_regiao or in a temporary copy of that
 * table. An instance maps its properties into Campo lists, and BaseModel.Salvar writes them one
 * row at a time. The static methods support batch writing instead: CriaTabelaTemporariaPrecoRegiao
 * makes an empty copy keyed by region and barcode, and GravarListaDePrecos writes a whole list
 * into a named table with one multi-row INSERT. The name given to the constructor decides where
 * single-row saves go, so writes into the copy must pass the name that the creation method
 * returned.
 */
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace MideZo.Model.Scanntech
{
    public class ScanntechPrecoRegiao : BaseModel
    {
        //-------------------------Construtor

        public ScanntechPrecoRegiao(string tabelaTemporaria = "")
        {
            // grava na cópia temporária de scanntech_precos_regiao informada (gravações em lote)

            if (!string.IsNullOrWhiteSpace(tabelaTemporaria))
            {
                // A non-blank name sends every save made by this instance to that table instead of
                // the main one.
                NomeTabela = tabelaTemporaria;
            }
            else
            {
                NomeTabela = "scanntech_precos_regiao";
            }

            // Gravar puts the region id into this column, so one id is shared by many barcode rows
            // rather than naming a single row.
            NomeCampoId = "id_regiao_loja";
        }

        //-------------------------

        //-------------------------Campos

        public string Barcode { get; set; }
        public string Description { get; set; }
        public decimal Price_Avg { get; set; }
        public decimal Price_Median { get; set; }
        public decimal Price_Min { get; set; }
        public decimal Price_Max { get; set; }
        public decimal Price_Mode { get; set; }
        public decimal Quantity_Avg { get; set; }
        public DateTime Data_Processamento { get; set; }

        //-------------------------
        public void Gravar(long idRegiaoLoja)
        {
            // Id must be set before mapping, because MapearCampos copies this.Id into
            // id_regiao_loja.
            this.Id = idRegiaoLoja;
            this.campos = MapearCampos();
            base.Salvar(this);
        }
        public void Atualizar(string criterio = "")
        {
            this.campos = MapearCampos();
            // Uses the same mapping as Gravar but keeps the current Id and hands criterio to
            // Salvar unchanged.
            base.Salvar(this, criterio);
        }

        public void AlimentaValoresCorrentes()
        {
            // Fills camposCorrentes, not the campos list that Gravar and Atualizar fill, with the
            // current property values.
            this.camposCorrentes = MapearCampos();
        }

        private List<Campo> MapearCampos()
        {
            // Names and type tags must match the table columns, in the same order as the column
            // list in GravarListaDePrecos.
            return new List<Campo>() { 
                new Campo("id_regiao_loja", this.Id, "Integer"),
                new Campo("barcode", this.Barcode, "String"),
                new Campo("description", this.Description, "String"),
                new Campo("price_avg", this.Price_Avg, "Decimal"),
                new Campo("price_median", this.Price_Median, "Decimal"),
                new Campo("price_min", this.Price_Min, "Decimal"),
                new Campo("price_max", this.Price_Max, "Decimal"),
                new Campo("price_mode", this.Price_Mode, "Decimal"),
                new Campo("quantity_avg", this.Quantity_Avg, "Decimal"),
                new Campo("data_processamento", this.Data_Processamento, "DateTime"),
            };
        }

        /// <summary>
        /// Método que retorna o nome da tabela temporária criada
        /// </summary>
        /// <returns></returns>
        public static string CriaTabelaTemporariaPrecoRegiao()
        {
            // The last argument repeats the column list and ends in LIMIT 0, so as the tail of a
            // SELECT it yields the columns but no rows.
            string nomeTabela = MideZo.Util.CriarCopiaTabela(
                    "scanntech_precos_regiao",
                    "id_regiao_loja, barcode, description, price_avg, price_median, price_min, price_max, price_mode, quantity_avg, data_processamento",
                    "1 = 1",
                    "id_regiao_loja, barcode, description, price_avg, price_median, price_min, price_max, price_mode, quantity_avg, data_processamento LIMIT 0");

            // MySQL DDL: id_regiao_loja becomes the first column as an auto-increment INT, and the
            // primary key covers (id_regiao_loja, barcode). A repeated region and barcode pair
            // inside one batch therefore makes the whole INSERT fail with a duplicate-key error.
            LinearMonitorCommons.Model.BaseModel.ExecutaQuery("ALTER TABLE " + nomeTabela + " CHANGE COLUMN id_regiao_loja id_regiao_loja INT(10) NOT NULL AUTO_INCREMENT FIRST, ADD PRIMARY KEY(id_regiao_loja, barcode)");

            return nomeTabela;
        }

        /// <summary>
        /// Método que grava uma lista de preços em uma tabela especificada
        /// </summary>
        /// <param name="tabela"></param>
        /// <param name="lista"></param>
        public static void GravarListaDePrecos(string tabela, List<ScanntechPrecoRegiao> lista)
        {
            StringBuilder sb = new StringBuilder();
            // All rows go into this one statement, so the list must hold at least one price;
            // otherwise nothing follows VALUES.
            sb.Append("INSERT INTO " + tabela + " (id_regiao_loja, barcode, description, price_avg, price_median, price_min, price_max, price_mode, quantity_avg, data_processamento) VALUES ");

            for (int i = 0; i < lista.Count; i++)
            {
                var preco = lista[i];

                // Backslashes are doubled before quotes are doubled, so O'Ne\ becomes O''Ne\\
                // inside the quoted literal. A null description becomes an empty string.
                string descricao = (preco.Description ?? "").Replace("\\", "\\\\").Replace("'", "''");
                // A null barcode stays null, and interpolating it yields empty text, which gives
                // ''.
                string codigoBarras = preco.Barcode?.Replace("\\", "\\\\").Replace("'", "''");
                string dataProcessamento = preco.Data_Processamento.ToString("yyyy-MM-dd HH:mm:ss");

                // Id carries the region id. Numbers go in unquoted through
                // Util.FormataDecimalMysql, while text and the timestamp are wrapped in single
                // quotes.
                sb.Append($"({preco.Id}, '{codigoBarras}', '{descricao}', {Util.FormataDecimalMysql(preco.Price_Avg)}, {Util.FormataDecimalMysql(preco.Price_Median)}, {Util.FormataDecimalMysql(preco.Price_Min)}, {Util.FormataDecimalMysql(preco.Price_Max)}, {Util.FormataDecimalMysql(preco.Price_Mode)}, {Util.FormataDecimalMysql(preco.Quantity_Avg)}, '{dataProcessamento}')");

                // A comma goes between tuples only, so the last tuple closes the statement.
                if (i < lista.Count - 1)
                {
                    sb.Append(", ");
                }
            }

            // The whole list is written in a single database round trip.
            LinearMonitorCommons.Model.BaseModel.ExecutaQuery(sb.ToString());
        }
    }
}
