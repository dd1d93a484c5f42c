/*
 * Polls the payment service for sales already sent as charges and, when a charge comes back
 * finished, writes its payments into local tables. GetStatus reads pending rows of
 * smarttef_vendas, builds the charge id for each one and calls ConsultarStatus, which posts that
 * id and returns the raw JSON reply. A reply with code 200 and comanda status 21 triggers the
 * writes. The sale's old rows in the monthly logtef table and in smarttef_vendas_pagamentos are
 * deleted and each payment is inserted again. Card payments also get a wallet code from
 * RecuperaCarteira, and the sale is marked status 2. GetStatus sets the static config field and
 * ConsultarStatus reads it, so GetStatus must run first.
 */
using LinearMonitorCommons.DB;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Net;
using System.Runtime.Serialization;
using System.Text;

namespace MideZo.Model.POSControle
{
    public class SmartTEFGetStatus
    {
        /// <summary>
        /// Shared by every method in the class. GetStatus replaces it for the given filial, and
        /// ConsultarStatus reads its Token and passes it to ApiUrl. If ConsultarStatus is called on
        /// its own before any GetStatus, the field is still null.
        /// </summary>
        private static SmartTEFConfig config;

        /// <summary>
        /// Consulta o status na SmartTEF
        /// </summary>
        public static void GetStatus(int filial, IDbConnection conexao_)
        {
            // Any exception is rethrown unchanged, so the first failure ends the whole loop. Rows
            // not yet marked status 2 keep status 1 and are picked up again on the next call.
            try
            {
                Retorno retorno = new Retorno();
                config = new SmartTEFConfig(filial, conexao_);
                // Only sales already sent (status 1) and not flagged for removal are read, in
                // ascending id order.
                string sql = "select id, cupom, caixa, data, operador from smarttef_vendas " +
                    $"where filial = {filial} and status = 1 and excluir = 0 order by id";

                // This second connection is only handed to SmartTEFAuth.Auth. The reader below
                // runs on the caller's conexao_.
                using (IDbConnection conexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader dr = LinearMonitorCommons.DB.DBHelper.RecuperaReader(sql, conexao_, -1, CommandBehavior.Default))
                    {
                        while (dr.Read())
                        {
                            DateTime dtEmissao_ = dr.GetDateTime(dr.GetOrdinal("data"));
                            // There is one log table per month: logtef followed by the two-digit
                            // year and two-digit month of the sale's date.
                            string tabelaLog = $"logtef{dtEmissao_:yyMM}";
                            // When that month's table does not exist, the sale is skipped without
                            // calling the service. It keeps status 1, so it is retried on every
                            // call.
                            if (LinearMonitorCommons.DB.DBHelper.TabelaExistente(tabelaLog, null))
                            {
                                int id = dr.GetInt32(dr.GetOrdinal("id"));
                                int cupom = dr.GetInt32(dr.GetOrdinal("cupom"));
                                int caixa = dr.GetInt16(dr.GetOrdinal("caixa"));
                                string operador = dr.GetString(dr.GetOrdinal("operador"));

                                // An empty operator becomes "0" because the value is later passed
                                // to int.Parse for the card log row.
                                if (operador == "")
                                    operador = "0";

                                // A token is requested for every sale row, not once per call.
                                string auth = SmartTEFAuth.Auth(filial, conexao);

                                Consulta consulta = new Consulta();
                                // This must build the same id that NewItem sent. Caixa digits come
                                // first, then the cupom's six digits: caixa 3 and cupom 1234 give "3001234".
                                consulta.IDCobranca = caixa.ToString() + cupom.ToString("000000");

                                // Any HTTP failure raised inside ConsultarStatus propagates out of
                                // GetStatus.
                                string responseFromServer = ConsultarStatus(auth, consulta);
                                string pagamentos = "";

                                // The raw reply text is also kept, because it is stored in
                                // json_consulta_resposta once the sale is processed.
                                retorno = Newtonsoft.Json.JsonConvert.DeserializeObject<Retorno>(responseFromServer);

                                // Only a successful reply whose comanda status is exactly "21" is
                                // processed. Any other reply leaves the row at status 1 for a
                                // later poll.
                                if (retorno != null && retorno.ResponseCode == "200" && retorno.Data.ComandaStatus == "21")
                                {
                                    // Apaga a venda para por os pagamentos
                                    sql = $"delete from {tabelaLog} where cupom = '{cupom:000000}' " +
                                        $"and caixa = '{caixa}' and emissao = '{dtEmissao_:yyyy-MM-dd}' " +
                                        $"and empresa = {filial}";
                                    // Deleting first makes a rerun repeatable: rows inserted by an
                                    // earlier run that then failed are removed before the payments
                                    // are written again. The cupom is matched as six zero-padded
                                    // digits, so 1234 is compared as '001234'.
                                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql);

                                    // Apaga registros antigos de debug sempre antes de inserir
                                    sql = $"delete from smarttef_vendas_pagamentos where id = {id}";
                                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql);

                                    List<Payment> payments = new List<Payment>();
                                    // Pagamentos arrives as a JSON string inside the reply, so it
                                    // is deserialized a second time into the payment list.
                                    payments = Newtonsoft.Json.JsonConvert.DeserializeObject<List<Payment>>(retorno.Data.Pagamentos);
                                    pagamentos = retorno.Data.Pagamentos;

                                    // Only payments whose NameBase is dinheiro or cartao are
                                    // written here. Any other kind gets no row, though it stays in
                                    // json_pagamentos.
                                    foreach (Payment payment in payments)
                                    {
                                        // Dinheiro
                                        if (payment.NameBase.ToLower() == "dinheiro")
                                        {
                                            // Cash goes only to smarttef_vendas_pagamentos, with
                                            // the literal type DINHEIRO and one installment; it
                                            // gets no row in the monthly log table. This name test
                                            // lowercases but does not trim, unlike the card test
                                            // below.
                                            sql = "insert into smarttef_vendas_pagamentos (id, nsu, dtpagamento, teftipo, tefautorizacao, valor, parcelas) " +
                                                $"values ({id}, '{EscapaTexto(payment.TEFNSUHost)}', " +
                                                $"'{payment.TEFDataHora.ToString("yyyy-MM-dd HH:mm:ss")}', " +
                                                $"'DINHEIRO', '{EscapaTexto(payment.TEFAutorizacao)}', {FormataValor(payment.PaidAmount)}, 1)";
                                            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql);
                                        }
                                        // Cartão credito / debito
                                        else if (payment.NameBase.ToLower().Trim() == "cartao")
                                        {
                                            // cupom_tef is filled from the sale's own cupom column
                                            // of the current reader row.
                                            string cupom_ = dr.GetString(dr.GetOrdinal("cupom"));

                                            // Fields the service does not supply get fixed
                                            // defaults. bandeira and autorizadora stay 0, and
                                            // those zeros are what RecuperaCarteira receives.
                                            LogTEFFields logTEFFields = new LogTEFFields
                                            {
                                                status = 0,
                                                caixa = dr.GetString(dr.GetOrdinal("caixa")),
                                                cupom = dr.GetString(dr.GetOrdinal("cupom")),
                                                empresa = filial,
                                                emissao = payment.TEFDataHora,
                                                hora = payment.TEFDataHora,
                                                nsu = payment.TEFNSUHost,
                                                nsusitef = payment.TEFNSUSitef,
                                                valor = payment.PaidAmount,
                                                parcelas = int.Parse(payment.TEFParcelas),
                                                bin = "0",
                                                tipo = 0,
                                                mode = 0,
                                                modedesc = "",
                                                bandeira = 0,
                                                instituicao = "",
                                                autorizadora = 0,
                                                operador = int.Parse(operador),
                                                cupom_tef = cupom_,
                                                dtcancel = "null",
                                                origem = 0,
                                                carteira = 0,
                                                dttransacao = payment.TEFDataHora,
                                                autorizacao = payment.TEFAutorizacao,
                                                cod_estabelecimento = "",
                                                num_cartao_fatura = "",
                                                num_fatura = "",
                                                cg1_cod = 0,
                                                cpf_cod = "",
                                                ultimos_digitos_cartao = ""
                                            };
                                            // TEFType picks the institution text and the mode
                                            // code. The mode later becomes the four-digit modality
                                            // for RecuperaCarteira, e.g. 100 gives "0100".
                                            switch (payment.TEFType)
                                            {
                                                case "01":
                                                    logTEFFields.instituicao = $"SMARTTEF DEBITO {payment.TEFCartaoStr}";
                                                    logTEFFields.mode = 100;
                                                    logTEFFields.modedesc = "Cartao de Debito a Vista";
                                                    break;
                                                case "02":
                                                    logTEFFields.instituicao = $"SMARTTEF CREDITO {payment.TEFCartaoStr}";
                                                    logTEFFields.mode = 200;
                                                    logTEFFields.modedesc = "Cartao de Credito a Vista";
                                                    // More than one installment switches credit to mode
                                                    // 202. TEFParcelas must be numeric text, or
                                                    // int.Parse throws.
                                                    if (int.Parse(payment.TEFParcelas) > 1)
                                                    {
                                                        logTEFFields.mode = 202;
                                                        logTEFFields.modedesc = "Cartao de Credito Parcelado Estabelecimento";
                                                    }
                                                    break;
                                                case "03":
                                                    logTEFFields.instituicao = $"SMARTTEF VOUCHER {payment.TEFCartaoStr}";
                                                    logTEFFields.mode = 300;
                                                    logTEFFields.modedesc = "Cartao Voucher a Vista";
                                                    break;
                                                case "06":
                                                    logTEFFields.instituicao = "SMARTTEF PIX";
                                                    logTEFFields.mode = 999;
                                                    logTEFFields.modedesc = "PIX Smart TEF";
                                                    break;
                                                // Unknown types still get a log row, with mode 0 and
                                                // institution DESCONHECIDO, and the wallet lookup
                                                // searches for that text.
                                                default:
                                                    logTEFFields.instituicao = "DESCONHECIDO";
                                                    logTEFFields.mode = 0;
                                                    logTEFFields.modedesc = "Tipo não identificado";
                                                    break;

                                            }
                                            // mode is padded to four digits so RecuperaCarteira
                                            // can split it into two halves. 202 gives "0202",
                                            // split into "02" and "02"; 999 gives "0999", split
                                            // into "09" and "99". A result of 0 means no wallet
                                            // matched.
                                            logTEFFields.carteira = RecuperaCarteira(logTEFFields.empresa, logTEFFields.instituicao, logTEFFields.mode.ToString("0000"),
                                                logTEFFields.emissao, logTEFFields.parcelas, logTEFFields.bandeira, logTEFFields.autorizadora);

                                            string dtcancel = logTEFFields.dtcancel;

                                            // The literal text null is written unquoted, as SQL
                                            // NULL. Any other value is parsed as a date and
                                            // written quoted as yyyy-MM-dd.
                                            if (logTEFFields.dtcancel != "null")
                                            {
                                                dtcancel = "'" + DateTime.Parse(logTEFFields.dtcancel).ToString("yyyy-MM-dd") + "'";
                                            }

                                            // Text from the service goes through EscapaTexto and
                                            // the amount through FormataValor. emissao and hora
                                            // both come from the same TEFDataHora, split into a
                                            // date column and a time column.
                                            sql = $"insert into {tabelaLog} (status, caixa, cupom, empresa, emissao, hora, nsu, nsusitef, valor, " +
                                            "parcelas, bin, tipo, mode, modedesc, bandeira, instituicao, autorizadora, operador, " +
                                            "cupom_tef, dtcancel, origem, carteira, dttransacao, autorizacao, cod_estabelecimento, " +
                                            "num_cartao_fatura, num_fatura, cg1_cod, cpf_cod, ultimos_digitos_cartao)" +
                                            $"values ({logTEFFields.status}, '{EscapaTexto(logTEFFields.caixa)}', '{EscapaTexto(logTEFFields.cupom)}', {logTEFFields.empresa}, " +
                                            $"'{logTEFFields.emissao:yyyy-MM-dd}', '{logTEFFields.hora:HH:mm:ss}', " +
                                            $"'{EscapaTexto(logTEFFields.nsu)}', '{EscapaTexto(logTEFFields.nsusitef)}', {FormataValor(logTEFFields.valor)}, {logTEFFields.parcelas}, " +
                                            $"'{logTEFFields.bin}', {logTEFFields.tipo}, {logTEFFields.mode}, '{logTEFFields.modedesc}', " +
                                            $"{logTEFFields.bandeira}, '{EscapaTexto(logTEFFields.instituicao)}', {logTEFFields.autorizadora}, {logTEFFields.operador}, " +
                                            $"'{EscapaTexto(logTEFFields.cupom_tef)}', {dtcancel}, {logTEFFields.origem}, " +
                                            $"{logTEFFields.carteira}, '{logTEFFields.dttransacao:yyyy-MM-dd}', '{EscapaTexto(logTEFFields.autorizacao)}', " +
                                            $"'{logTEFFields.cod_estabelecimento}', " +
                                            $"'{logTEFFields.num_cartao_fatura}', '{logTEFFields.num_fatura}', " +
                                            $"{logTEFFields.cg1_cod}, '{logTEFFields.cpf_cod}', '{logTEFFields.ultimos_digitos_cartao}')";
                                            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql);

                                            // Debug via comunicação SmartPOS
                                            sql = "insert into smarttef_vendas_pagamentos (id, nsu, dtpagamento, teftipo, tefautorizacao, valor, parcelas) " +
                                                $"values ({id}, '{EscapaTexto(logTEFFields.nsu)}', '{logTEFFields.dttransacao:yyyy-MM-dd HH:mm:ss}', " +
                                                $"'{EscapaTexto(payment.TEFCartaoStr)}', '{EscapaTexto(logTEFFields.autorizacao)}', {FormataValor(logTEFFields.valor)}, {logTEFFields.parcelas})";
                                            // The debug row stores the card name text in teftipo,
                                            // where cash rows store DINHEIRO.
                                            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql);
                                        }
                                    }

                                    // Status 2 is set last, after every payment row is written, so
                                    // the sale leaves the status 1 query only once processing has
                                    // finished. The raw reply and the payment JSON are kept on the
                                    // row.
                                    sql = $"update smarttef_vendas set status = 2, json_consulta_resposta = '{EscapaTexto(responseFromServer)}', " +
                                        $"json_pagamentos = '{EscapaTexto(pagamentos)}' where id = {id}";

                                    EvneNex.DB.DBHelper.ExecutaInstrucaoSQL(sql);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Requisita o status da cobrança
        /// </summary>
        public static string ConsultarStatus(string auth, Consulta consulta)
        {
            // Posts the charge id as JSON and returns the reply body unparsed; GetStatus does the
            // deserialization.
            try
            {
                // Depends on config having been set by GetStatus.
                string url = ApiUrl.SmartPOSUrlGetStatus(config);

                // Consulta serializes to a single field, e.g. {"IDCobranca":"3001234"}.
                string jsonEnvio = Newtonsoft.Json.JsonConvert.SerializeObject(consulta);

                WebRequest request_ = WebRequest.Create(url);
                request_.Method = "POST";
                request_.ContentType = "application/json";
                // A null Token is sent as an empty header value; the header is not left out.
                request_.Headers.Add("Ocp-Apim-Subscription-Key", config.Token ?? "");
                request_.Headers.Add("Authorization", "Bearer " + auth);

                byte[] byteArray_ = Encoding.UTF8.GetBytes(jsonEnvio);
                // ContentLength is the UTF-8 byte count of the body, not its character count.
                request_.ContentLength = byteArray_.Length;

                using (Stream dataStream = request_.GetRequestStream())
                {
                    dataStream.Write(byteArray_, 0, byteArray_.Length);
                }

                // GetResponse throws a WebException for non-success HTTP status codes, so only
                // successful bodies are returned.
                using (WebResponse response = request_.GetResponse())
                {
                    using (Stream reader = response.GetResponseStream())
                    {
                        using (StreamReader responseFromServer = new StreamReader(reader))
                        {
                            return responseFromServer.ReadToEnd();
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Recupera a carteira a partir da instituição sitef e modalidade
        /// </summary>
        static long RecuperaCarteira(int filial, string instituicao, string modalidade, DateTime data, int parcelas, long bandeira, int autorizadora)
        {
            // Stays 0 when neither lookup finds an active wallet.
            long cod_carteira = 0;

            // When this parameter is "1", both queries also require the institution's bandeira and
            // autorizadora codes to match.
            string tef_importacartao_tipo = EvneNex.DB.DBHelper.LerParametro("TES_IMPORTACARTAO_TIPO", true, filial);

            string instituicaoSql = EscapaTexto(instituicao);

            // The modality string is split into its first two and last two characters, so it needs
            // at least two characters. lpad pads stored values such as 2 to '02' before comparing.
            // The CASE keeps wallets whose tipovencimento is not 7. For type 7 with dtemissao 1
            // and prazo below vencimento, it keeps only those whose day range holds the day of
            // data. Other type 7 rows give NULL and are dropped.
            string sql = "select cod_carteira from carteiras c " +
                "inner join carteiras_tef ct on c.codigo = ct.cod_carteira and c.empresa = ct.emp_carteira " +
                "inner join st_instituicaocartaotef ict on ct.instituicaotef = ict.tab_cod " +
                $"where ict.tab_desc = '{instituicaoSql}' and lpad(ct.modalidadetef,2,'0') = '{modalidade.Substring(0, 2).PadLeft(2, '0')}' " +
                $"and lpad(ct.modalidadetefcond,2,'0') = '{modalidade.Substring(modalidade.Length - 2, 2).PadLeft(2, '0')}' " +
                $"and ct.parcelastef = {parcelas} and c.ativo = 1 and c.empresa = {filial} " +
                $"and (case when (c.tipovencimento=7 and c.dtemissao=1 and (c.prazo < c.vencimento) and (day('{LinearMonitorCommons.Helper.FormataData(data, 0)}') between c.prazo And c.vencimento)) then 1 = 1 when (c.tipovencimento <> 7) then 1 = 1 End)";

            if (tef_importacartao_tipo == "1")
            {
                sql += $" and ict.cod_bandsitef = {bandeira} and ict.cod_autorsitef = {autorizadora}";
            }

            using (IDbConnection cnn = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
            {
                using (IDataReader dr = LinearMonitorCommons.DB.DBHelper.RecuperaReader(sql, cnn, -1, CommandBehavior.Default))
                {
                    // Only the first row is read, so when several wallets match, the one returned
                    // depends on the database's row order.
                    if (dr.Read())
                    {
                        cod_carteira = dr.GetInt64(dr.GetOrdinal("cod_carteira"));
                    }
                    else
                    {
                        // The first reader is closed before the fallback query reuses the same
                        // connection.
                        dr.Close();

                        // The fallback looks the wallet up on carteiras directly, without
                        // carteiras_tef, and compares the modality columns as stored, without
                        // lpad. Type 7 wallets with dtemissao 1 are filtered by the day range
                        // alone, and every other wallet passes.
                        sql = "select codigo from carteiras a " +
                            "inner join st_instituicaocartaotef b on b.tab_cod = a.instituicaotef " +
                            $"where b.tab_desc = '{instituicaoSql}' and modalidadetef = '{modalidade.Substring(0, 2).PadLeft(2, '0')}' " +
                            $"and modalidadetefcond = '{modalidade.Substring(modalidade.Length - 2, 2).PadLeft(2, '0')}' and parcelastef = {parcelas} " +
                            $"and ativo = 1 and empresa = {filial} " +
                            $"and (case when (a.tipovencimento=7 and a.dtemissao=1) then day('{LinearMonitorCommons.Helper.FormataData(data, 0)}') between a.prazo and a.vencimento else 1 = 1 end)";

                        if (tef_importacartao_tipo == "1")
                        {
                            sql += $" and b.cod_bandsitef = {bandeira} and b.cod_autorsitef = {autorizadora}";
                        }

                        IDataReader drCodigo = LinearMonitorCommons.DB.DBHelper.RecuperaReader(sql, cnn, -1, CommandBehavior.Default);

                        // If this query also finds nothing, cod_carteira stays 0.
                        if (drCodigo.Read())
                        {
                            cod_carteira = drCodigo.GetInt64(drCodigo.GetOrdinal("codigo"));
                        }
                    }
                }
            }

            return cod_carteira;
        }

        /// <summary>
        /// Doubles backslashes and single quotes so text can sit inside a quoted SQL literal, and
        /// turns null into empty text. For example, it's becomes it''s and a\b becomes a\\b.
        /// </summary>
        private static string EscapaTexto(string valor)
        {
            return (valor ?? "").Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Parses with the invariant culture, where a dot is the decimal point and commas are group
        /// separators. "1,234.50" gives "1234.50", but "12,50" gives "1250". Throws on null or
        /// non-numeric text.
        /// </summary>
        private static string FormataValor(string valor)
        {
            return decimal.Parse(valor, NumberStyles.Number, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Request body for the status call. DataMember keeps the JSON name IDCobranca.
        /// </summary>
        [DataContract]
        public class Consulta
        {
            [DataMember(Name = "IDCobranca")]
            public string IDCobranca { get; set; }
        }

        /// <summary>
        /// One entry of the Pagamentos JSON. Amount and installments arrive as text and are parsed
        /// only where they are used.
        /// </summary>
        public class Payment
        {
            public string NameBase { get; set; }
            public string Name { get; set; }
            public string TEFType { get; set; }
            public string TEFRede { get; set; }
            public string TEFCartao { get; set; }
            public string TEFRedeStr { get; set; }
            public string TEFCartaoStr { get; set; }
            public string TEFParcelas { get; set; }
            public DateTime TEFDataHora { get; set; }
            public string TEFAutorizacao { get; set; }
            public string TEFNSUSitef { get; set; }
            public string TEFNSUHost { get; set; }
            public string PaidAmount { get; set; }

        }

        /// <summary>
        /// Pagamentos holds the payment list as an embedded JSON string, not as an array.
        /// </summary>
        public class Data
        {
            public string Cnpj { get; set; }
            public string IDCobranca { get; set; }
            public string ComandaStatus { get; set; }
            public string Pagamentos { get; set; }
        }

        /// <summary>
        /// Top-level reply. ResponseCode is compared as the text "200".
        /// </summary>
        public class Retorno
        {
            public string ResponseCode { get; set; }
            public Data Data { get; set; }
            public string Msg { get; set; }
        }

        /// <summary>
        /// Holds one row for the monthly logtef table; the property names match its insert columns.
        /// </summary>
        class LogTEFFields
        {
            public int status { get; set; }
            public string caixa { get; set; }
            public string cupom { get; set; }
            public int empresa { get; set; }
            public DateTime emissao { get; set; }
            public DateTime hora { get; set; }
            public string nsu { get; set; }
            public string nsusitef { get; set; }
            public string valor { get; set; }
            public int parcelas { get; set; }
            public string bin { get; set; }
            public int tipo { get; set; }
            public int mode { get; set; }
            public string modedesc { get; set; }
            public long bandeira { get; set; }
            public string instituicao { get; set; }
            public int autorizadora { get; set; }
            public int operador { get; set; }
            public string cupom_tef { get; set; }
            public string dtcancel { get; set; }
            public int origem { get; set; }
            public long carteira { get; set; }
            public DateTime dttransacao { get; set; }
            public string autorizacao { get; set; }
            public string cod_estabelecimento { get; set; }
            public string num_cartao_fatura { get; set; }
            public string num_fatura { get; set; }
            public int cg1_cod { get; set; }
            public string cpf_cod { get; set; }
            public string ultimos_digitos_cartao { get; set; }
        }
    }
}
