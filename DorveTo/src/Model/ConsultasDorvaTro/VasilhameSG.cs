/*
 * Handles container-ticket requests of type VV, VR and RE that arrive in one pipe-separated
 * parameter, keyed by company and ticket code. VV reads the pending items of a ticket and writes a
 * text reply into the caller's dictionary. VR takes item lines, records returned quantities in
 * vasilhames_itens and then closes the ticket once every item is fully returned. RE takes a header
 * line followed by item lines and inserts a new ticket with its items. Many numeric values cut
 * from the incoming lines pass through SomenteNumeros before going into the SQL text.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using EvneNex;
using DorveTo.Controllers;
using DorveTo.Model;
using EvneNex.Model;

namespace DorveTo.Model.ConsultasDorvaTro
{
    public class VasilhameSG : BaseModel
    {
        /// <summary>
        /// ParametroConsulta is read as "type|line|ticket". The method returns true whenever
        /// nothing throws, including for an unknown type, and returns false after logging any
        /// exception, such as a parameter with fewer than three parts or a non-numeric ticket or
        /// store.
        /// </summary>
        public bool WSLinearControle_Vasilhame(ConsultasSGController.DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            try
            {
                Util.CriarLog("Vasilhame - Iniciando Fluxo, dados: " + Consulta.ParametroConsulta, "ConsultaSG", "WSLinearControle_Vasilhame", true, false, false, true);
                string[] lista = Convert.ToString(Consulta.ParametroConsulta).Split('|');
                string tipo = lista[0].ToString();
                string linha = lista[1].ToString();
                long CodigoTicket = Convert.ToInt32(lista[2]);
                int empresa = Convert.ToInt32(Consulta.Loja);

                Util.CriarLog("Vasilhame - Tipo de Consulta: " + tipo.ToUpper(), "ConsultaSG", "WSLinearControle_Vasilhame");

                // Inside the line part '&' stands for '|', because '|' already separates the three
                // parameter parts; RE later splits its fields on the restored '|'.
                linha = linha.Replace("&", "|");
                // The type is upper-cased, so "vv" behaves like "VV"; any other type does nothing
                // and still returns true.
                switch (tipo.ToUpper())
                {
                    case "VV":
                        VerificaVasilhame(empresa, CodigoTicket, Consulta, ref data);
                        break;
                    case "VR":
                        RetornaVasilhame(linha, empresa, CodigoTicket);
                        break;
                    case "RE":
                        EmprestimoVasilhame(linha, empresa, CodigoTicket);
                        break;
                }
                return true;
            }
            catch (Exception e)
            {
                Util.CriarLog("Vasilhame Erro: " + e.Message, "ConsultasSG", "WSLinearControle_Vasilhame", false, true);
                return false;
            }
        }

        /// <summary>
        /// Lists the items of a ticket whose loan is not yet effective, with net quantity item_qtde
        /// minus item_qtdetrocado, and adds the reply text plus the caller's Caixa and Loja to
        /// data. Dictionary.Add throws if any of the three keys is already present, and the caller
        /// turns that into a false result.
        /// </summary>
        private static void VerificaVasilhame(int empresa, long CodigoTicket, ConsultasSGController.DadosConsulta Consulta, ref Dictionary<string, object> data)
        {
            DataTable rsSQL;
            DataRow Linha = null;
            DataRow LinhaCG = null;
            string retorno = "";
            int CgCod = 0;
            string CGC_CPF = "";

            string csql = "select v.cg1_cod, v.vas_cod, e.es1_codbarra, vi.es1_cod, (vi.item_qtde - vi.item_qtdetrocado) as qtde_liquida, vi.emprestimo from vasilhames v";
            csql = csql + " inner join vasilhames_itens vi on v.vas_cod = vi.vas_cod inner join es1p e on vi.es1_cod = e.es1_cod";
            csql = csql + " where vi.emprestimo_efetivado = 0 and v.vas_empresa = " + empresa.ToString() + " and v.vas_cod = " + CodigoTicket.ToString();

            Util.CriarLog("Vasilhame VV - csql: " + csql, "ConsultaSG", "WSLinearControle_Vasilhame");
            rsSQL = BaseModel.ExecutaQueryDT(csql);

            bool emprestimo = false;

            if ((rsSQL != null) && (rsSQL.Rows.Count > 0))
            {
                // Each item becomes one line: "1", the barcode left-padded with zeros to 14,
                // es1_cod to 8, the net quantity to 4, then the loan flag. Barcode 789, code 12,
                // quantity 3 and flag 0 give "1000000000007890000001200030". PadLeft never
                // truncates, so longer values widen the line.
                foreach (DataRow _Linha in rsSQL.Rows)
                {
                    Linha = _Linha;
                    // Lines are joined with CRLF, and this check keeps the first line from
                    // starting with a break.
                    if (retorno.Trim() != "")
                        retorno = retorno + "\r\n";
                    retorno = retorno + "1";
                    retorno = retorno + Linha["es1_codbarra"].ToString().PadLeft(14, '0');
                    retorno = retorno + Linha["es1_cod"].ToString().PadLeft(8, '0');
                    retorno = retorno + Linha["qtde_liquida"].ToString().PadLeft(4, '0');
                    retorno = retorno + Convert.ToInt32(Linha["emprestimo"]).ToString();

                    // When several rows are loans, CgCod ends up holding the customer of the last
                    // one, and only that customer is looked up.
                    if (Convert.ToInt32(Linha["emprestimo"]) == 1)
                    {
                        emprestimo = true;
                        CgCod = Convert.ToInt32(Linha["cg1_cod"]);
                    }
                }
            }
            else
            {
                Util.CriarLog("Vasilhame VV - Não encontrou dados de Vasilhame", "ConsultaSG", "WSLinearControle_Vasilhame");
            }

            // CgCod is set only together with emprestimo, so the customer section is added only
            // when a pending item is a loan with a positive customer code.
            if (CgCod > 0)
            {
                if (emprestimo == true)
                {
                    csql = "select cg1_nome, cg1_tipopessoa, cg1_cpf, cg1_cgc from cg1 where cg1_cod = " + CgCod.ToString();

                    Util.CriarLog("Vasilhame Emprestimo - csql: " + csql, "ConsultaSG", "WSLinearControle_Vasilhame");
                    rsSQL = BaseModel.ExecutaQueryDT(csql);

                    if ((rsSQL != null) && (rsSQL.Rows.Count > 0))
                    {
                        // Only the last returned row is kept.
                        foreach (DataRow _LinhaCG in rsSQL.Rows)
                        {
                            LinhaCG = _LinhaCG;
                        }

                        // Person type "J" selects the cg1_cgc document, and any other type selects
                        // cg1_cpf.
                        if (LinhaCG["cg1_tipopessoa"].ToString() == "J")
                            CGC_CPF = LinhaCG["cg1_cgc"].ToString();
                        else
                            CGC_CPF = LinhaCG["cg1_cpf"].ToString();

                        if (retorno.Trim() != "")
                            retorno = retorno + "\r\n";
                        // The customer line is pipe-separated rather than fixed-width:
                        // "2|code|document|name", for example "2|15|document|name" for customer
                        // 15.
                        retorno = retorno + "2" + "|";
                        retorno = retorno + CgCod.ToString() + "|";
                        retorno = retorno + CGC_CPF + "|";
                        retorno = retorno + LinhaCG["cg1_nome"].ToString();
                    }
                    else
                    {
                        Util.CriarLog("Vasilhame VV - Emprestimo - não encontrou dados", "ConsultaSG", "WSLinearControle_Vasilhame");
                    }
                    if (rsSQL != null)
                        rsSQL.Dispose();
                }
            }

            if (rsSQL != null)
                rsSQL.Dispose();

            Util.CriarLog("Vasilhame VV - Dados de Retorno - Resposta: " + retorno + " / Caixa: " + Consulta.Caixa + " / Loja: " + Consulta.Loja, "ConsultaSG", "WSLinearControle_Vasilhame");
            data.Add("Resposta", retorno);
            data.Add("Caixa", Consulta.Caixa);
            data.Add("Loja", Consulta.Loja);
        }

        /// <summary>
        /// Records returned quantities for a ticket. Each non-empty line is matched to an item by
        /// the 8 characters at position 15, and vasilhames_itens is updated according to whether
        /// that item is a loan. Lines are split on '\n' only, so a trailing '\r' stays at the end
        /// of each line.
        /// </summary>
        private static void RetornaVasilhame(string linhaVasilhame, int empresa, long CodigoTicket)
        {
            string csql = "", linha = "";
            string Where = "";
            long EsCod = 0;
            DataRow Linha = null;

            decimal _qtdeTrocada = 0;

            Util.CriarLog("Vasilhame VR - linhaVasilhame = " + linhaVasilhame, "ConsultaSG", "WSLinearControle_Vasilhame");

            DataTable rsSQL;
            string[] _linhaVasilhame = linhaVasilhame.Split('\n');
            for (int i = 0; i <= _linhaVasilhame.GetUpperBound(0); i++)
            {
                linha = _linhaVasilhame[i];
                if (linha.Trim() != "")
                {
                    // The line's code is matched to es1.es1_cod, while the item rows are joined
                    // through es1.es1_vasilhame; that es1_vasilhame value (EsCod) is what the
                    // update filters on.
                    csql = "select v.vas_cod, vi.item_qtde,  vi.item_qtdeTrocado, e.es1_vasilhame , vi.emprestimo from vasilhames v inner join vasilhames_itens vi on v.vas_cod = vi.vas_cod";
                    csql = csql + " inner join es1 e on e.es1_vasilhame = vi.es1_cod and e.es1_empresa = v.vas_empresa";
                    csql = csql + " where v.vas_empresa =  " + empresa.ToString() + " and v.vas_cod =  " + CodigoTicket.ToString() + " and e.es1_cod = " + SomenteNumeros(linha.Substring(15, 8));

                    Util.CriarLog("Vasilhame VR - csql = " + csql, "ConsultaSG", "WSLinearControle_Vasilhame");
                    rsSQL = BaseModel.ExecutaQueryDT(csql);
                    if ((rsSQL != null) && (rsSQL.Rows.Count > 0))
                    {
                        // When several rows match, the values of the last row decide the update.
                        foreach (DataRow _Linha in rsSQL.Rows)
                        {
                            Linha = _Linha;
                        }

                        if (Linha["item_qtdeTrocado"] != null)
                            _qtdeTrocada = 0;
                        else
                            _qtdeTrocada = Util.Moeda(Convert.ToDecimal(Linha["item_qtdeTrocado"]), 2);

                        EsCod = Convert.ToInt64(clsGeral.VerficaNulo(Convert.ToDecimal(Linha["es1_vasilhame"]), "N"));

                        // A loan item has its loan marked effective. If the quantity in the 3
                        // characters at position 24 is below item_qtde, item_qtdeTrocado becomes
                        // the difference, so item_qtde 10 and quantity "003" give 7.00; otherwise
                        // it becomes item_qtde.
                        if (Convert.ToInt32(Linha["emprestimo"]) == 1)
                        {
                            if (Convert.ToDecimal(linha.Substring(24, 3)) < Convert.ToDecimal(Linha["item_qtde"])) // então não Cobre todas as quantidade cadastrado no item do Emprestimo
                            {
                                csql = "update vasilhames_itens set emprestimo_efetivado = 1 , item_qtdeTrocado = " + Util.gVgPt(Util.Moeda(Convert.ToDecimal(Convert.ToString(Linha["item_qtde"])) - Convert.ToDecimal(linha.Substring(24, 3)), 2).ToString(), false);
                                
                                Where = "where vas_cod = " + CodigoTicket.ToString() + " and es1_cod = " + EsCod.ToString() + " and emprestimo = 1";
                            }
                            else
                            {
                                csql = "update vasilhames_itens set emprestimo_efetivado = 1 , item_qtdeTrocado = item_qtde";
                                Where = "where vas_cod = " + CodigoTicket.ToString() + " and es1_cod = " + EsCod.ToString() + " and emprestimo = 1";
                            }
                        }
                        else
                        {
                            // A non-loan item whose typed quantity fits in what is still open adds
                            // that quantity to item_qtdeTrocado: item_qtde 10, trocado 4 and
                            // quantity 5 give 9. A larger quantity, such as 8, only fills the item
                            // up to item_qtde, giving 10.
                            if (Convert.ToDecimal(linha.Substring(24, 3)) <= Convert.ToDecimal(Linha["item_qtde"]) - Convert.ToDecimal(Linha["item_qtdeTrocado"]))
                            {
                                //QTDE Maior então coloca dentro da Item_qtdeTrocado
                                csql = "update vasilhames_itens set item_qtdeTrocado = item_qtdeTrocado + " + Util.gVgPt(Util.Moeda(_qtdeTrocada + Convert.ToDecimal(linha.Substring(24, 3)), 2).ToString(),false);
                                Where = "where vas_cod = " + CodigoTicket.ToString() + " and es1_cod = " + EsCod.ToString() + " and emprestimo = 0";
                            }
                            else
                            {
                                //QTDE Menor que a quantidade da digitada e o que falta dentro da Item_qtdeTrocado
                                csql = "update vasilhames_itens set item_qtdeTrocado = item_qtdeTrocado + (item_qtde - item_qtdeTrocado)";
                                Where = "where vas_cod =  " + CodigoTicket.ToString() + " and es1_cod = " + EsCod.ToString() + " and emprestimo = 0";
                            }
                        }

                        //incluindo colunas para gravar cupom e data da venda
                        if (CampoExistente("vasilhames_itens", "cupom") == true && linha.Length > 28)
                        {
                            csql = csql + ", cupom = " + SomenteNumeros(linha.Substring(31, 8)) + ",";
                            csql = csql + "data_cupom = '" + clsGeral.Formata_Data(SomenteNumeros(linha.Substring(39, 2)) + "/" + SomenteNumeros(linha.Substring(41, 2)) + "/" + SomenteNumeros(linha.Substring(43, 2)), "DS") + " " + SomenteNumeros(linha.Substring(45, 2)) + ":" + SomenteNumeros(linha.Substring(47, 2)) + ":" + SomenteNumeros(linha.Substring(49, 2)) + "',";
                            csql = csql + "caixa = " + SomenteNumeros(linha.Substring(27, 3));
                        }

                        // The where part goes last, after the optional columns, so the SET list
                        // stays ahead of it.
                        csql = csql + " " + Where;
                        Util.CriarLog("Vasilhame VR - CSQL Update = " + csql, "ConsultaSG", "WSLinearControle_Vasilhame");
                        BaseModel.ExecutaQuery(csql);
                    }
                    else
                    {
                        Util.CriarLog("Vasilhame VR - não encontrou dados", "ConsultaSG", "WSLinearControle_Vasilhame");
                    }
                    if (rsSQL != null)
                        rsSQL.Dispose();
                }
            }

            // Runs once after all lines, even when none matched: the ticket gets status 2 only
            // when the sum of item_qtde equals the sum of item_qtdeTrocado over all its items.
            csql = "update vasilhames va set va.vas_status = 2 ";
            csql = csql + " where va.vas_empresa =  " + empresa.ToString() + " and va.vas_cod =  " + CodigoTicket.ToString();
			csql = csql + " and (select sum(item_qtde) from vasilhames_itens vai where vai.vas_cod = va.vas_cod) = ";
			csql = csql + "     (select sum(item_qtdeTrocado) from vasilhames_itens vai where vai.vas_cod = va.vas_cod)";
			
            Util.CriarLog("Vasilhame VR - CSQL Update2 = " + csql, "ConsultaSG", "WSLinearControle_Vasilhame");
            BaseModel.ExecutaQuery(csql);
        }

        /// <summary>
        /// Creates a ticket from lines split on '\n' and then on '|'. A line starting with "2"
        /// inserts the vasilhames header and sets the sale date, time, caixa and cupom. A line
        /// starting with "1" inserts an item that reuses the values set by the most recent header
        /// line, so the header must come before its items.
        /// </summary>
        private static void EmprestimoVasilhame(string linhaVasilhame, int empresa, long CodigoTicket)
        {
            Util.CriarLog("Vasilhame RE - linhaVasilhame = " + linhaVasilhame, "ConsultaSG", "WSLinearControle_Vasilhame");

            string linha = "", vasilhames_cab = "";
            string[] _linhaVasilhame = linhaVasilhame.Split('\n');
            string[] dados;

            string HoraVenda = "00:00:00";
            string DataVenda = "";
            string CaixaVenda = "";
            string CupomVenda = "";

            for (int i = 0; i <= _linhaVasilhame.GetUpperBound(0); i++)
            {
                // Trim also removes the '\r' of CRLF lines, and blank lines are skipped by the
                // Left check below.
                linha = _linhaVasilhame[i].Trim();
                if (Util.Left(linha, 1) != "")
                {
                    dados = linha.Split('|');

                    if (dados[0].Trim() == "2")
                    {
                        // dados[6] holds the sale date as three two-digit pairs joined with '/' in
                        // the order given, optionally followed by six digits of time;
                        // "010224153000" gives date "01/02/24" and time "15:30:00", and without a
                        // time HoraVenda stays "00:00:00".
                        DataVenda = (SomenteNumeros(dados[6].Substring(0, 2)) + "/" + SomenteNumeros(dados[6].Substring(2, 2)) + "/" + SomenteNumeros(dados[6].Substring(4, 2)));
                        CaixaVenda = dados[4];
                        CupomVenda = dados[5];

                        if ((dados[6].Substring(6, 6) != "") && (dados[6].Substring(6, 6).Length == 6))
                        {
                            HoraVenda = SomenteNumeros(dados[6].Substring(6, 2)) + ":" + SomenteNumeros(dados[6].Substring(8, 2)) + ":" + SomenteNumeros(dados[6].Substring(10, 2));
                        }

                        // The header row gets status 1, an empty observation, caixa padded to 3
                        // and cupom to 6 digits, today as the delivery date, the current time as
                        // the inclusion time and user 9999; dados[1] supplies cg1_cod.
                        vasilhames_cab = "vas_cod, vas_empresa, cg1_cod, vas_dtEntrega, vas_status, vas_observacao, caixa, cupom, dt_venda, vas_datahora_inclusao, vas_usuario_inclusao";
                        vasilhames_cab = "insert into vasilhames (" + vasilhames_cab + ") values(";
                        vasilhames_cab = vasilhames_cab + CodigoTicket.ToString() + ",";
                        vasilhames_cab = vasilhames_cab + empresa.ToString() + ",";
                        vasilhames_cab = vasilhames_cab + SomenteNumeros(dados[1]) + ",";
                        vasilhames_cab = vasilhames_cab + clsGeral.Formata_Data(DateTime.Now.ToShortDateString(), "D") + ",";
                        vasilhames_cab = vasilhames_cab + "1,";
                        vasilhames_cab = vasilhames_cab + "'',";
                        vasilhames_cab = vasilhames_cab + "'" + Convert.ToInt32(dados[4]).ToString("000") + "',";
                        vasilhames_cab = vasilhames_cab + "'" + Convert.ToInt32(dados[5]).ToString("000000") + "',";
                        vasilhames_cab = vasilhames_cab + clsGeral.Formata_Data(DataVenda, "D") + ",";
                        vasilhames_cab = vasilhames_cab + clsGeral.Formata_Data(DateTime.Now.ToString(), "DT") + ",";
                        vasilhames_cab = vasilhames_cab + "9999";
                        vasilhames_cab = vasilhames_cab + ")";

                        Util.CriarLog("Vasilhame RE - csql = " + vasilhames_cab, "ConsultaSG", "WSLinearControle_Vasilhame");
                        BaseModel.ExecutaQuery(vasilhames_cab);
                    }
                    else if (dados[0].Trim() == "1")
                    {
                        // Items are inserted with item_qtdetrocado 0 and emprestimo_efetivado 1;
                        // dados[1] supplies es1_cod, dados[2] the quantity and dados[3] the
                        // emprestimo flag.
                        string VasilhamesListaCampos = "vas_cod, es1_cod, item_qtde, item_qtdetrocado, emprestimo, emprestimo_efetivado";
                        // The cupom, data_cupom and caixa columns are added only when
                        // vasilhames_itens has them, checked once for the column list and again
                        // for the values.
                        if (CampoExistente("vasilhames_itens", "cupom") == true)
                        {
                            VasilhamesListaCampos = VasilhamesListaCampos + ", cupom, data_cupom, caixa";
                        }
                        vasilhames_cab = "insert into vasilhames_itens (" + VasilhamesListaCampos + ") values(";
                        vasilhames_cab = vasilhames_cab + CodigoTicket.ToString() + ",";
                        vasilhames_cab = vasilhames_cab + SomenteNumeros(dados[1]) + ",";
                        vasilhames_cab = vasilhames_cab + SomenteNumeros(dados[2]) + ",";
                        vasilhames_cab = vasilhames_cab + "0,";
                        vasilhames_cab = vasilhames_cab + SomenteNumeros(dados[3]) + ",";
                        vasilhames_cab = vasilhames_cab + "1";

                        if (CampoExistente("vasilhames_itens", "cupom") == true)
                        {
                            vasilhames_cab = vasilhames_cab + "," + SomenteNumeros(CupomVenda) + ",";
                            vasilhames_cab = vasilhames_cab + "'" + clsGeral.Formata_Data(DataVenda, "DS") + " " + HoraVenda + "',";
                            vasilhames_cab = vasilhames_cab + SomenteNumeros(CaixaVenda);
                        }

                        vasilhames_cab = vasilhames_cab + ")";

                        Util.CriarLog("Vasilhame VR - CSQL Insert = " + vasilhames_cab, "ConsultaSG", "WSLinearControle_Vasilhame");
                        BaseModel.ExecutaQuery(vasilhames_cab);
                    }
                }
            }
        }

        /// <summary>
        /// Keeps only digits and '.', so "12a.3-" gives "12.3"; null, or text with neither digits
        /// nor dots, gives an empty string.
        /// </summary>
        private static string SomenteNumeros(string valor)
        {
            if (valor == null)
                return "";
            return new string(valor.Where(ch => (ch >= '0' && ch <= '9') || ch == '.').ToArray());
        }
    }
}
