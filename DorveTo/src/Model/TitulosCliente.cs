/*
 * Settles a customer's open receivables, which are rows of table fn1, from a point-of-sale
 * payment, and lists those receivables with late charges added. Titulos reads the open titles with
 * the earliest due date first. It flags a title as overdue once the grace days have passed, and it
 * spreads the total fine over the overdue titles according to each one's share of value.
 * BaixaTitulos takes that list, or one posted back as JSON with marcado set, and uses up the
 * payment one title at a time. It splits the first title that the money left over cannot fully
 * cover. Both methods log their result and return null when an error escapes their handlers.
 * LocalizarPorQuery and ConstruirTitulos map the rows of any query without calculating fees.
 */
using Microsoft.CSharp.RuntimeBinder;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using EvneNex.DB;
using EvneNex.Model;
using EvneNex;

namespace DorveTo.Model
{
    /// <summary>
    /// One instance stands for one fn1 row plus the values computed for display. Before calling
    /// Salvar, BaixaTitulos adds a Campo entry to the inherited campos list for each column it
    /// wants written, so setting a property does not by itself decide what Salvar receives.
    /// </summary>
    public class TitulosCliente : BaseModel
    {
        /// <summary>
        /// Gives BaseModel the table name, the key column name and the fact that the key is not
        /// auto-incremented. Both save paths in BaixaTitulos still set fn1_num themselves, either
        /// through a where clause or through a Campo from clsGeral.ProxCod.
        /// </summary>
        public TitulosCliente()
        {
            NomeTabela = "fn1";
            NomeCampoId = "fn1_code";
            IdAutoIncrement = false;
        }

        /// <summary>
        /// BaixaTitulos pays only titles whose value here is 1. Titulos always loads it as 0, so a
        /// list meant for payment needs the flag set before it reaches BaixaTitulos.
        /// </summary>
        [DataMember(Name = "marcado")]
        public int marcado { get; set; }

        [DataMember(Name = "fn1_doc")]
        public string fn1_doc { get; set; }

        [DataMember(Name = "fn1_tipo")]
        public string fn1_tipo { get; set; }

        [DataMember(Name = "fn1_parc")]
        public int fn1_parc { get; set; }

        [DataMember(Name = "fn1_empresa")]
        public int fn1_empresa { get; set; }

        [DataMember(Name = "fn1_emissao")]
        public DateTime fn1_emissao { get; set; }

        [DataMember(Name = "fn1_venc")]
        public DateTime fn1_venc { get; set; }

        [DataMember(Name = "fn1_vencreal")]
        public DateTime fn1_vencreal { get; set; }

        [DataMember(Name = "bruto")]
        public double bruto { get; set; }

        /// <summary>
        /// Filled from the query alias fa7_vdesc + fn1_desconto, so it holds both discount sources
        /// together.
        /// </summary>
        [DataMember(Name = "descontos")]
        public double descontos { get; set; }

        /// <summary>
        /// Read from fn1_multa. For an overdue title, Titulos later overwrites it with the prorated
        /// fine plus interest plus this original value.
        /// </summary>
        [DataMember(Name = "acrescimos")]
        public double acrescimos { get; set; }

        /// <summary>
        /// Starts as bruto - descontos + acrescimos. After the fee passes in Titulos, an overdue
        /// title's value also includes its interest and prorated fine. BaixaTitulos compares this
        /// value with the payment left over.
        /// </summary>
        [DataMember(Name = "liquido")]
        public double liquido { get; set; }

        [DataMember(Name = "fn1_num")]
        public long fn1_num { get; set; }

        /// <summary>
        /// 1 when fn1_vencreal plus PAR_Carencia days is before today, otherwise 0. Only titles
        /// with 1 receive a fine or interest.
        /// </summary>
        [DataMember(Name = "vencido")]
        public int vencido { get; set; }

        /// <summary>
        /// Interest computed by Titulos for an overdue title when FIN_JUROS is "SIM", otherwise 0.
        /// BaixaTitulos writes it to the fn1_multabaixa column.
        /// </summary>
        [DataMember(Name = "taxa")]
        public double taxa { get; set; }

        /// <summary>
        /// The fine share that Titulos assigns to this title after spreading the total fine.
        /// BaixaTitulos writes it to fn1_vmulta.
        /// </summary>
        [DataMember(Name = "vMulta")]
        public double vMulta { get; set; }

        [DataMember(Name = "num_titulo")]
        public long num_titulo { get; set; }

        [DataMember(Name = "tes_num")]
        public long tes_num { get; set; }

        [DataMember(Name = "fa7_num")]
        public long fa7_num { get; set; }

        [DataMember(Name = "pv1_cod")]
        public long pv1_cod { get; set; }

        [DataMember(Name = "tes_carteira")]
        public int tes_carteira { get; set; }

        [DataMember(Name = "Fn1_Juros")]
        public double Fn1_Juros { get; set; }

        [DataMember(Name = "Fn1_multabaixa")]
        public double Fn1_multabaixa { get; set; }

        /// <summary>
        /// Held as text in "yyyy-MM-dd HH:mm:ss" form. BaixaTitulos sets it to today at midnight
        /// and parses it again for the fn1_dtbaixa of the paid part of a split.
        /// </summary>
        [DataMember(Name = "FN1_DTBAIXA")]
        public string FN1_DTBAIXA { get; set; }

        [DataMember(Name = "Fn1_Recto")]
        public int Fn1_Recto { get; set; }

        [DataMember(Name = "fn1_desconto")]
        public double fn1_desconto { get; set; }


        //Variável interna para identificar se é tipo título normal (1), se é tipo baixa de título (2) ou se é desdobramento
        //1 - normal
        //2 - baixado
        //3 - desdobramento
        [DataMember(Name = "tipo_titulo")]
        public int tipotitulo { get; set; }

        [DataMember(Name = "fn1_hist")]
        public string fn1_hist { get; set; }

        [DataMember(Name = "cg6_cod")]
        public long cg6_cod { get; set; }

        [DataMember(Name = "fnb_cod")]
        public string fnb_cod { get; set; }

        [DataMember(Name = "cc_cod")]
        public int cc_cod { get; set; }

        [DataMember(Name = "fn1_clfluxo")]
        public string fn1_clfluxo { get; set; }

        /// <summary>
        /// A new title created by a split gets 2 here, together with controle_fn1 and
        /// controle_fn1_emp pointing at the original title's number and company.
        /// </summary>
        [DataMember(Name = "controle")]
        public int controle { get; set; }

        [DataMember(Name = "controle_fn1")]
        public int controle_fn1 { get; set; }

        [DataMember(Name = "controle_fn1_emp")]
        public int controle_fn1_emp { get; set; }

        [DataMember(Name = "fn1_motivo")]
        public string fn1_motivo { get; set; }

        [DataMember(Name = "cg1_contato")]
        public int cg1_contato { get; set; }

        [DataMember(Name = "fn1_hist2")]
        public string fn1_hist2 { get; set; }

        [DataMember(Name = "retorno")]
        public int retorno { get; set; }

        /// <summary>
        /// Keeps the acrescimos value read from the database, because Titulos overwrites acrescimos
        /// with the fee totals and needs the original to rebuild liquido.
        /// </summary>
        [DataMember(Name = "acrescimos_calculo")]
        public double acrescimos_calculo { get; set; }

        /// <summary>
        /// The PAR_ fields copy the fee parameters that Titulos read. Each title therefore carries
        /// the settings it was priced with, and BaixaTitulos copies this value into fn1_juros.
        /// </summary>
        [DataMember(Name = "PAR_VlrJuros")]
        public double PAR_VlrJuros { get; set; }

        [DataMember(Name = "PAR_VlrMulta")]
        public double PAR_VlrMulta { get; set; }

        [DataMember(Name = "PAR_Juros")]
        public int PAR_Juros { get; set; }

        [DataMember(Name = "PAR_Multa")]
        public int PAR_Multa { get; set; }

        [DataMember(Name = "PAR_TipoJuros")]
        public int PAR_TipoJuros { get; set; }

        [DataMember(Name = "PAR_TipoMulta")]
        public int PAR_TipoMulta { get; set; }

        [DataMember(Name = "PAR_Carencia")]
        public int PAR_Carencia { get; set; }

        [DataMember(Name = "descricaoTipoTitulo")]
        public string descricaoTipoTitulo { get; set; }

        /// <summary>
        /// The register number as a three-digit, zero-padded string, for example 7 becomes "007".
        /// </summary>
        [DataMember(Name = "Caixa")]
        public string Caixa { get; set; }

        [DataMember(Name = "Operador")]
        public int Operador { get; set; }

        /// <summary>
        /// Takes the customer, the amount received and the payment method code, and returns the
        /// titles that were paid. When a title has to be split, the returned list holds only its
        /// paid part. The caller's list order decides which titles are paid first. Everything is
        /// written before the unblock check, so a later failure returns null even though saves have
        /// already happened.
        /// </summary>
        public static List<TitulosCliente> BaixaTitulos(long codigocliente, double vlrPagamento, int CodFinalizadora, string JsonTitulosBaixar = "", int CaixaImpressora = 0, int OperadorID = 0)
        {
            try
            {
                // The caller's register and operator are kept here for the fn1_aux audit rows. The
                // parameters themselves are reset and reused as working values, which are filled
                // again from the original title when a split happens.
                int CaixaImpressoraPDV = CaixaImpressora;
                int OperadorIDPDV = OperadorID;
                CaixaImpressora = 0;
                OperadorID = 0;

                // An empty or blank JSON string loads the customer's open titles through Titulos.
                // Otherwise the JSON is deserialized as is. A null string throws on Trim, and so
                // does a null list on the loop, and in both cases the method returns null.
                List<TitulosCliente> lstTitulos;
                //Recupera títulos a baixar
                if (JsonTitulosBaixar.Trim() == "")
                { 
                    lstTitulos = new List<TitulosCliente>();
                    lstTitulos = TitulosCliente.Titulos(codigocliente);
                }
                else
                {
                    lstTitulos = JsonConvert.DeserializeObject<List<TitulosCliente>>(JsonTitulosBaixar);
                }

                List<TitulosCliente> titulosbaixados = new List<TitulosCliente>();

                //Localiza código do motivo por parâmetro.
                long CodigoMotivo = Convert.ToInt32(DBHelper.LerParametro("FIN_AGLUTINA", true, 9999));
                // Holds the original title's cg6_cod so it can be copied onto both titles created
                // by a split, while the original row gets CodigoMotivo instead.
                long CodTaxa = 0;

                // Titles are processed in list order. Once vlrPagamento reaches 0, the remaining
                // marked titles are skipped, and the split branch ends the loop outright.
                foreach (TitulosCliente t in lstTitulos)
                {
                    //Verifica se deve baixar o título ou se não há mais valor a pagar
                    if (vlrPagamento > 0 && t.marcado == 1)
                    {
                        // The date part only, so the stored settlement time is always midnight of
                        // the current day.
                        t.FN1_DTBAIXA = DateTime.Now.Date.ToString("yyyy-MM-dd HH:mm:ss");
                        t.Fn1_Juros = t.PAR_VlrJuros;
                        t.Fn1_multabaixa = t.taxa;
                        t.Caixa = CaixaImpressora.ToString("000");
                        t.Operador = OperadorID;

                        if (t.Caixa != "" && t.Caixa != "000")
                        {
                            t.campos.Add(new Campo("Caixa", t.Caixa, "String"));
                        }
                        
                        if (OperadorID != 0)
                        {
                            t.campos.Add(new Campo("Operador", t.Operador, "Integer"));
                        }

                        // Set both for a title paid in full and for the original row of a split.
                        // The paid part of a split is marked 3.
                        t.tipotitulo = 2;   //Se é normal ou desdobramento
                        t.campos.Add(new Campo("fn1_dtbaixa", t.FN1_DTBAIXA, "Date"));
                        t.campos.Add(new Campo("fn1_juros", t.Fn1_Juros, "Decimal"));
                        t.campos.Add(new Campo("fn1_vmulta", t.vMulta, "Decimal"));
                        t.campos.Add(new Campo("fn1_multabaixa", t.Fn1_multabaixa, "Decimal"));
                        // These columns are written in both branches below, because each branch
                        // calls t.Salvar after adding its own extra columns.
                        t.campos.Add(new Campo("fn1_hist", "Pagamento PDV - Titulos Cliente", "String"));                        
                        t.Id = t.fn1_num;

                        //Verifica se o pagamento é suficiente para quitar o título
                        //Se sim não precisa desdobrar o título baixa o título inteiro
                        string finalizadora = (DBHelper.LerNome("finalizadoras", "codigo = '" + CodFinalizadora.ToString() + "' AND empresa in (" + t.fn1_empresa + ",999)", "nome", "C", "", "", null) ?? "").Replace("\\", "\\\\").Replace("'", "''");

                        // Full settlement when the title fits within the money left. Example: with
                        // a payment of 200 and marked titles of 120 and 150, the first passes here
                        // and 80 remains; the second has 150 > 80 and goes to the split branch.
                        if (t.liquido <= vlrPagamento)
                        {
                            t.campos.Add(new Campo("fn1_desconto", t.liquido, "Decimal"));
                            t.campos.Add(new Campo("fn1_motivo", "Pagamento PDV - Titulos Cliente", "String"));
                            // Writes the collected columns to the row that matches both the title
                            // number and the company. A number alone is not enough to identify a
                            // title here.
                            t.Salvar(t, "fn1_num = " + t.fn1_num.ToString() + " and fn1_empresa = " + t.fn1_empresa.ToString(), false);

                            //Insere taxa extra em título, caso seja ou não empresa matriz
                            try
                            {
                                // Every paid title gets a fn1_taxaextra row carrying its liquido.
                                // If an fn1_aux row already exists, its audit columns are updated;
                                // otherwise a new row is inserted that also records the payment
                                // method code and its escaped name.
                                DataTable dtt = BaseModel.ExecutaQueryDT(String.Format("select * from fn1_aux where fn1_num = {0} and fn1_empresa = {1}", t.fn1_num, t.fn1_empresa));

                                if (dtt.Rows.Count != 0)
                                {
                                    string queryTaxa = "insert into fn1_taxaextra(fn1_num, fn1_empresa,cod_taxa,vlr_taxa,per_taxa,aplicado_na_baixa) values(" + t.fn1_num.ToString() + "," + t.fn1_empresa.ToString() + ",'1011'," + Util.gVgPt(t.liquido.ToString()) + ",100.000,1)";
                                    BaseModel.ExecutaQuery(queryTaxa);

                                    string queryAux = "update fn1_aux set datahora_inclusao = '{0}', usuario_inclusao = {1}, datahora_baixa = '{2}', operador_baixa = {3}, caixa_baixa = {4} where fn1_num = {5} and fn1_empresa = {6}";
                                    BaseModel.ExecutaQuery(String.Format(queryAux,
                                                                         Convert.ToDateTime(t.fn1_emissao).ToString("yyyy-MM-dd HH:mm:ss"),
                                                                         9999,
                                                                         Convert.ToDateTime(DateTime.Now).ToString("yyyy-MM-dd HH:mm:ss"),
                                                                         OperadorIDPDV,
                                                                         CaixaImpressoraPDV,
                                                                         t.fn1_num,
                                                                         t.fn1_empresa));
                                }
                                else
                                {
                                    string queryTaxa = "insert into fn1_taxaextra(fn1_num, fn1_empresa,cod_taxa,vlr_taxa,per_taxa,aplicado_na_baixa) values(" + t.fn1_num.ToString() + "," + t.fn1_empresa.ToString() + ",'1011'," + Util.gVgPt(t.liquido.ToString()) + ",100.000,1)";
                                    BaseModel.ExecutaQuery(queryTaxa);

                                    string queryAux = "insert into fn1_aux (fn1_num, fn1_empresa, datahora_inclusao, usuario_inclusao, datahora_baixa, operador_baixa, caixa_baixa, codfin_baixa, nomefin_baixa) values("
                                                        + t.fn1_num.ToString() + ","
                                                        + t.fn1_empresa.ToString() + ",'"
                                                        + Convert.ToDateTime(t.fn1_emissao).ToString("yyyy-MM-dd HH:mm:ss") + "', 9999,'"
                                                        + Convert.ToDateTime(DateTime.Now).ToString("yyyy-MM-dd HH:mm:ss") + "',"
                                                        + OperadorIDPDV.ToString() + ","
                                                        + CaixaImpressoraPDV.ToString() + ","
                                                        + CodFinalizadora.ToString() + ",'"
                                                        + finalizadora + "')";
                                    BaseModel.ExecutaQuery(queryAux);
                                }                                
                            }
                            catch (Exception ex)
                            {
                                // Errors in the audit inserts are only logged. The title was
                                // already saved above, so it is still returned and its value is
                                // still subtracted from the payment.
                                Util.CriarLog("ERRO: " + ex.Message, "TitulosCliente", "Inserir Taxa Extra", false, true, false, false);
                            }

                            //Retorna o título baixado
                            titulosbaixados.Add(t);

                            //Atualiza saldo que sobra para o próximo título
                            vlrPagamento = Util.Moeda(vlrPagamento - t.liquido, 2);
                        }
                        else
                        {
                            //Neste tratamento o pagamento gerado é de menor valor do que o do título
                            //como SG é obrigatório vincular um título a finalizadora o
                            //título será desdobrado em 2 um pago e um em aberto

                            //Recupera Caixa e Operador do título original
                            CaixaImpressora = Convert.ToInt16((DBHelper.LerNome("fn1", "fn1_num = '" + t.fn1_num.ToString() + "' AND fn1_empresa = " + t.fn1_empresa.ToString(), "caixa", "N")));
                            // The register and operator are read back from the stored original row
                            // and passed on to both new titles. Convert.ToInt16 limits them to the
                            // Int16 range.
                            OperadorID = Convert.ToInt16(DBHelper.LerNome("fn1", "fn1_num = '" + t.fn1_num.ToString() + "' AND fn1_empresa = " + t.fn1_empresa.ToString(), "operador", "N"));

                            CodTaxa = t.cg6_cod;

                            //Atualiza o título original para pagamento baixado
                            t.campos.Add(new Campo("cg6_cod", CodigoMotivo, "Integer"));
                            t.campos.Add(new Campo("fn1_motivo", "TITULO DESDOBRADO: Pagamento PDV - Titulos Cliente", "String"));
                            // Closes the original row in full, with the settlement date and other
                            // columns set earlier, and gives it the grouping motive code. Its
                            // value is carried forward by the two new titles t1 and t2.
                            t.Salvar(t, "fn1_num = " + t.fn1_num.ToString() + " and fn1_empresa = " + t.fn1_empresa.ToString(), false);

                            // t1 is the paid part of the split. Its value equals the money left
                            // over and it is saved already settled.
                            TitulosCliente t1 = new TitulosCliente();
                            // A number for a new fn1 row. It must be taken before t1 is saved,
                            // because it goes into t1's fn1_num column.
                            long codigoNovoTitulo = clsGeral.ProxCod("fn1", "fn1_num");

                            //Baixa o novo título criado no desdobramento
                            t1.tipotitulo = 3; //Se é normal ou desdobramento
                            t1.Caixa = CaixaImpressora.ToString("000");
                            t1.Operador = OperadorID;
                            t1.campos.Add(new Campo("Caixa", t1.Caixa, "String"));
                            t1.campos.Add(new Campo("Operador", t1.Operador, "Integer"));
                            t1.campos.Add(new Campo("fn1_num", codigoNovoTitulo, "Integer"));
                            t1.campos.Add(new Campo("fn1_empresa", t.fn1_empresa, "Integer"));
                            t1.campos.Add(new Campo("cg1_cod", codigocliente, "Integer"));

                            //Verifica se o título já é desdobrido
                            if (Util.Left(t.fn1_doc, 1).ToUpper() == "D")
                            {
                                // Example: document "123" becomes "D 123", while "D 123" or "d
                                // 123" stays as it is. Repeated splits therefore do not stack
                                // prefixes.
                                t1.campos.Add(new Campo("fn1_doc", t.fn1_doc, "String"));
                            }
                            else
                            {
                                t1.campos.Add(new Campo("fn1_doc", "D " + t.fn1_doc, "String"));
                            }

                            t1.campos.Add(new Campo("fn1_tipo", t.fn1_tipo, "String"));
                            t1.campos.Add(new Campo("fn1_emissao", Convert.ToDateTime(t.fn1_emissao).ToString("yyyy-MM-dd HH:mm:ss"), "Date"));
                            t1.campos.Add(new Campo("cg6_cod", CodTaxa, "Integer"));
                            t1.campos.Add(new Campo("fn1_parc", 1, "Integer"));
                            // Example: a title with liquido 150 and 80 left to pay gives t1 a
                            // value of 80.
                            t1.campos.Add(new Campo("fn1_valor", Util.Moeda(Util.gVgPt(vlrPagamento), 2), "Decimal"));
                            t1.campos.Add(new Campo("fn1_venc", Convert.ToDateTime(t.fn1_venc).ToString("yyyy-MM-dd HH:mm:ss"), "Date"));
                            t1.campos.Add(new Campo("fn1_vencreal", Convert.ToDateTime(t.fn1_vencreal).ToString("yyyy-MM-dd HH:mm:ss"), "Date"));
                            t1.campos.Add(new Campo("tes_num", t.tes_num, "Integer"));
                            t1.campos.Add(new Campo("fa7_num", t.fa7_num, "Integer"));
                            t1.campos.Add(new Campo("tes_carteira", t.tes_carteira, "Integer"));
                            t1.campos.Add(new Campo("fn1_hist", "Pagamento PDV - Titulos Cliente", "String"));
                            t1.campos.Add(new Campo("fn1_hist2", "DESDOBRAMENTO: Pagamento PDV - Titulos Cliente", "String"));
                            t1.campos.Add(new Campo("fn1_motivo", "DESDOBRAMENTO: Pagamento PDV - Titulos Cliente", "String"));
                            t1.campos.Add(new Campo("fnb_cod", t.fnb_cod, "String"));
                            t1.campos.Add(new Campo("cc_cod", t.cc_cod, "Integer"));
                            t1.campos.Add(new Campo("fn1_clfluxo", t.fn1_clfluxo, "String"));
                            t1.campos.Add(new Campo("cg1_contato", t.cg1_contato, "Integer"));
                            t1.campos.Add(new Campo("pv1_cod", t.pv1_cod, "Integer"));

                            //Adiciona data, caixa, forprefe e operador da baixa
                            t1.campos.Add(new Campo("fn1_dtbaixa", Convert.ToDateTime(t.FN1_DTBAIXA).ToString("yyyy-MM-dd HH:mm:ss"), "Date"));
                            // Links t1 back to the closed original through controle_fn1 and
                            // controle_fn1_emp.
                            t1.campos.Add(new Campo("controle", 2, "Integer"));
                            t1.campos.Add(new Campo("controle_fn1", t.fn1_num, "Integer"));
                            t1.campos.Add(new Campo("controle_fn1_emp", t.fn1_empresa, "Integer"));
                            // Stores the amount paid here, in the same way the full-settlement
                            // branch stores the title's liquido in fn1_desconto.
                            t1.campos.Add(new Campo("fn1_desconto", Util.Moeda(Util.gVgPt(vlrPagamento), 2), "Decimal"));

                            // Called without a where clause, unlike the saves of the original row,
                            // because t1 is a new row.
                            t1.Salvar(t1);

                            // The Campo entries do not fill the properties, so the amounts for the
                            // returned copy are set here: bruto and liquido equal the amount paid,
                            // and descontos, acrescimos and taxa are 0.
                            t1.fn1_doc = "D " + t.fn1_doc;
                            t1.fn1_num = codigoNovoTitulo;
                            t1.fn1_emissao = t.fn1_emissao;
                            t1.fn1_vencreal = t.fn1_vencreal;
                            t1.bruto = Util.Moeda(Util.gVgPt(vlrPagamento), 2);
                            t1.liquido = Util.Moeda(Util.gVgPt(vlrPagamento), 2);
                            t1.descontos = 0;
                            t1.acrescimos = 0;
                            t1.taxa = 0;

                            // Only t1 represents the split in the returned list. Neither the
                            // closed original nor the open remainder t2 is added.
                            titulosbaixados.Add(t1);

                            //Insere taxa extra em título, caso seja ou não empresa matriz
                            try
                            {
                                // Because t1 is new, its audit rows are always inserted and never
                                // updated. They use t1's number with the original company.
                                string queryTaxa = "insert into fn1_taxaextra(fn1_num, fn1_empresa,cod_taxa,vlr_taxa,per_taxa,aplicado_na_baixa) values(" + t1.fn1_num.ToString() + "," + t.fn1_empresa.ToString() + ",'1011'," + DBHelper.gvgpt(Util.Moeda(vlrPagamento, 2).ToString()) + ",100.000,1)";
                                BaseModel.ExecutaQuery(queryTaxa);

                                string queryAux = "insert into fn1_aux (fn1_num, fn1_empresa, datahora_inclusao, usuario_inclusao, datahora_baixa, operador_baixa, caixa_baixa, codfin_baixa, nomefin_baixa) values("
                                                    + t1.fn1_num.ToString() + ","
                                                    + t.fn1_empresa.ToString() + ",'"
                                                    + Convert.ToDateTime(t.fn1_emissao).ToString("yyyy-MM-dd HH:mm:ss") + "', 9999,'"
                                                    + Convert.ToDateTime(DateTime.Now).ToString("yyyy-MM-dd HH:mm:ss") + "',"
                                                    + OperadorIDPDV.ToString() + ","
                                                    + CaixaImpressoraPDV.ToString() + ","
                                                    + CodFinalizadora.ToString() + ",'"
                                                    + finalizadora + "')";
                                BaseModel.ExecutaQuery(queryAux);
                            }
                            catch (Exception ex)
                            {
                                Util.CriarLog("ERRO: " + ex.Message, "TitulosCliente", "Inserir Taxa Extra Desdobramento", false, true, false, false);
                            }

                            //Recalcula o valor do novo título gerado que ficará em aberto no banco a ser recebido após pagamento
                            vlrPagamento = Util.Moeda(t.liquido - vlrPagamento, 2);
                            // A new call is required, because reusing codigoNovoTitulo would give
                            // t2 the same fn1_num as t1. From here vlrPagamento holds the open
                            // remainder, for example 150 - 80 = 70.
                            codigoNovoTitulo = clsGeral.ProxCod("fn1", "fn1_num");

                            //Cria o novo título que ficará em aberto
                            TitulosCliente t2 = new TitulosCliente();
                            // t2 is the open remainder. It gets the same register, operator,
                            // customer and document rules as t1, but no fn1_dtbaixa.
                            t2.Caixa = CaixaImpressora.ToString("000");
                            t2.Operador = OperadorID;
                            t2.campos.Add(new Campo("Caixa", t2.Caixa, "String"));
                            t2.campos.Add(new Campo("Operador", t2.Operador, "Integer"));
                            t2.campos.Add(new Campo("cg1_cod", codigocliente, "Integer"));

                            //Verifica se o título já é desdobrido
                            if (Util.Left(t.fn1_doc, 1).ToUpper() == "D")
                            {
                                t2.campos.Add(new Campo("fn1_doc", t.fn1_doc, "String"));
                            }
                            else
                            {
                                t2.campos.Add(new Campo("fn1_doc", "D " + t.fn1_doc, "String"));
                            }

                            t2.campos.Add(new Campo("fn1_tipo", t.fn1_tipo, "String"));

                            //Verifica parâmetro para ver se altera a data de vencimento ou não referente a venda a prazo
                            if (Convert.ToInt32(DBHelper.LerParametro("PDV_RECEBIMENTO_VENDA_PRAZO_ATUALIZA_VENCIMENTO", true, t.fn1_empresa)) == 0)
                            {
                                // When the parameter is 0, the remainder keeps the original
                                // emission and due dates.
                                t2.campos.Add(new Campo("fn1_emissao", Convert.ToDateTime(t.fn1_emissao).ToString("yyyy-MM-dd HH:mm:ss"), "Date"));
                                t2.campos.Add(new Campo("fn1_venc", Convert.ToDateTime(t.fn1_venc).ToString("yyyy-MM-dd HH:mm:ss"), "Date"));
                                t2.campos.Add(new Campo("fn1_vencreal", Convert.ToDateTime(t.fn1_vencreal).ToString("yyyy-MM-dd HH:mm:ss"), "Date"));
                            }
                            else
                            {
                                // When the parameter is set, an original title already past due
                                // moves the remainder's three dates to today. A title not yet due
                                // keeps its dates; one due today is not earlier than today, so it
                                // keeps them too.
                                if (t.fn1_vencreal < DateTime.Now.Date)
                                {
                                    t2.campos.Add(new Campo("fn1_emissao", DateTime.Now.Date.ToString("yyyy-MM-dd HH:mm:ss"), "Date"));
                                    t2.campos.Add(new Campo("fn1_venc", DateTime.Now.Date.ToString("yyyy-MM-dd HH:mm:ss"), "Date"));
                                    t2.campos.Add(new Campo("fn1_vencreal", DateTime.Now.Date.ToString("yyyy-MM-dd HH:mm:ss"), "Date"));
                                }
                                else
                                {
                                    t2.campos.Add(new Campo("fn1_emissao", Convert.ToDateTime(t.fn1_emissao).ToString("yyyy-MM-dd HH:mm:ss"), "Date"));
                                    t2.campos.Add(new Campo("fn1_venc", Convert.ToDateTime(t.fn1_venc).ToString("yyyy-MM-dd HH:mm:ss"), "Date"));
                                    t2.campos.Add(new Campo("fn1_vencreal", Convert.ToDateTime(t.fn1_vencreal).ToString("yyyy-MM-dd HH:mm:ss"), "Date"));
                                }
                            }
                            
                            t2.campos.Add(new Campo("cg6_cod", CodTaxa, "Integer"));
                            // The remainder is numbered installment 2, and t1 is installment 1,
                            // whatever the original's installment number was.
                            t2.campos.Add(new Campo("fn1_parc", 2, "Integer"));
                            t2.campos.Add(new Campo("fn1_valor", Util.Moeda(Util.gVgPt(vlrPagamento), 2), "Decimal"));
                            t2.campos.Add(new Campo("fn1_num", codigoNovoTitulo, "Integer"));
                            t2.campos.Add(new Campo("fn1_empresa", t.fn1_empresa, "Integer"));
                            t2.campos.Add(new Campo("tes_num", t.tes_num, "Integer"));
                            t2.campos.Add(new Campo("fa7_num", t.fa7_num, "Integer"));
                            t2.campos.Add(new Campo("tes_carteira", t.tes_carteira, "Integer"));
                            t2.campos.Add(new Campo("fn1_hist", "DESDOBRAMENTO: Pagamento PDV - Titulos Cliente", "String"));
                            t2.campos.Add(new Campo("fn1_hist2", "DESDOBRAMENTO: Pagamento PDV - Titulos Cliente", "String"));
                            t2.campos.Add(new Campo("fn1_motivo", "DESDOBRAMENTO: Pagamento PDV - Titulos Cliente", "String"));
                            t2.campos.Add(new Campo("fnb_cod", t.fnb_cod, "String"));
                            t2.campos.Add(new Campo("cc_cod", t.cc_cod, "Integer"));
                            t2.campos.Add(new Campo("fn1_clfluxo", t.fn1_clfluxo, "String"));
                            t2.campos.Add(new Campo("controle", 2, "Integer"));
                            t2.campos.Add(new Campo("controle_fn1", t.fn1_num, "Integer"));
                            t2.campos.Add(new Campo("controle_fn1_emp", t.fn1_empresa, "Integer"));
                            t2.campos.Add(new Campo("cg1_contato", t.cg1_contato, "Integer"));
                            t2.campos.Add(new Campo("pv1_cod", t.pv1_cod, "Integer"));

                            // Saved without fn1_dtbaixa, so the remainder stays open and is picked
                            // up by the next Titulos call.
                            t2.Salvar(t2);

                            // The payment is used up after a split, so any later marked titles
                            // stay untouched and are not returned.
                            break;
                        }
                    }
                }

                //Verifica se ativa o desbloqueio automático do cliente
                if (Convert.ToBoolean(int.Parse(DBHelper.LerParametro("PDV_RECEBIMENTO_VENDA_PRAZO_DESBLOQUEIO", true, 9999))))
                {
                    // Convert.ToBoolean of the parsed number turns on the unblock for any nonzero
                    // value. A non-numeric value throws outside the inner try and makes the method
                    // return null. The query uses the same open-title filter as Titulos, limited
                    // to titles due before today by the database's date.
                    string sqlSTitulosVencidos = "SELECT fn1_num, fn1_doc, cg1_cod, fn1_vencreal ";
                    sqlSTitulosVencidos += "FROM fn1 ";
                    sqlSTitulosVencidos += "WHERE ";
                    sqlSTitulosVencidos += "fn1.cg1_cod = " + codigocliente.ToString() + " AND ";
                    sqlSTitulosVencidos += "fn1_dtbaixa IS NULL AND fn1.fatura = 0 AND fn1.cg6_cod <> -1 AND ";
                    sqlSTitulosVencidos += "fn1_vencreal < curdate()";
                    try
                    {

                        using (var c = DBHelper.ConexaoBD())
                        {
                            using (IDataReader reader = DBHelper.RecuperaReader(sqlSTitulosVencidos, c))
                            {
                                // Only when the customer has no overdue open title left is
                                // cg1_ativo set to 0 and a history row of type 2 recorded.
                                if (!reader.Read())
                                {
                                    //Desbloqueia Cliente
                                    sqlSTitulosVencidos = "update cg1 set cg1_ativo = 0 where cg1_cod = " + codigocliente.ToString();

                                    // If ExecutaQuery reports failure, the throw below goes to the
                                    // local catch. It is logged there, and the titles already paid
                                    // are still returned.
                                    if (BaseModel.ExecutaQuery(sqlSTitulosVencidos))
                                    {
                                        //Cria histórico
                                        sqlSTitulosVencidos = "insert into cg1_bloqueio(cg1_cod, data,tipo,motivo) values(" + codigocliente.ToString() + ", '" + DateTime.Now.ToString("yyyy-MM-dd") + "', 2, 'Desbloqueio automático após quitação de títulos vencidos.')";
                                        BaseModel.ExecutaQuery(sqlSTitulosVencidos);
                                        Util.CriarLog("Cliente " + codigocliente.ToString() + " desbloqueado após quitação de Títulos vencidos.");
                                    }
                                    else
                                        throw new Exception("Erro ao atualizar cg1("+ sqlSTitulosVencidos +")");
                                }
                            }
                        }


                    }
                    catch (Exception er)
                    {
                        Util.CriarLog("Erro ao desbloquear cliente (" + codigocliente.ToString() + "): " + er.Message, "TitulosCliente", "BaixaTitulos");
                    }
                }


                //Retorna o título baixado
                Util.CriarLog("Títulos Baixados (" + codigocliente.ToString() + "): " + JsonConvert.SerializeObject(titulosbaixados));
                // Returns an empty list when no title was marked or when the payment was 0 or
                // less.
                return titulosbaixados;
            }
            catch (Exception ex)
            {
                // Any other error is logged with this method's name and the caller gets null
                // instead of a list.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                return null;
            }
        }

        /// <summary>
        /// Lists the customer's open titles that are not invoiced and whose cg6_cod is not -1, with
        /// fees applied. filial is used only when PDV_RECEBIMENTO_VENDA_PRAZO_POR_LOJA is "2". The
        /// list is ordered by due date.
        /// </summary>
        public static List<TitulosCliente> Titulos(long codigocliente = 0, int filial = 0, List<TitulosCliente> lstTitulos = null)
        {
            try
            {
                // Interest is calculated only when FIN_JUROS is exactly "SIM". A fine is
                // calculated whenever FIN_MULTA is nonzero.
                bool Juros = false;
                double vlrmultaTitulo = 0;
                double vlrJurosTitulo = 0;

                double vlrMulta = 0;                                                          //Soma total de multa
                double PAR_CaculoParaMulta = 0;                                               //Soma total do liquido para calculo da multa
                double vlrJuros = 0;                                                          //Soma total de do juros
                double PAR_CaculoParaJuros = 0;                                               //Soma total do liquido para calculo do juros
                double par_JurosMulta = 0;
                int i = 0;
                int par_Juros = 0;

                string titulosbaixar = "";

                List<TitulosCliente> lstRetorno = new List<TitulosCliente>();

                //Parâmetros de juros e multa
                if (DBHelper.LerParametro("FIN_JUROS", false) == "SIM")
                {
                    Juros = true;
                    par_Juros = 1;
                }

                // Each fee parameter goes through Convert, so a non-numeric value throws and the
                // method returns null.
                double PAR_VlrJuros = Convert.ToDouble(DBHelper.LerParametro("FIN_VALORJUROS_RECEBER", true));
                int PAR_TipoJuros = Convert.ToInt32(DBHelper.LerParametro("FIN_TIPO_JUROS", true));
                int PAR_TipoMulta = Convert.ToInt32(DBHelper.LerParametro("FIN_TIPO_MULTA", true));
                int par_Multa = Convert.ToInt32(DBHelper.LerParametro("FIN_MULTA", true));
                double PAR_VlrMulta = Convert.ToDouble(DBHelper.LerParametro("FIN_VALOR_MULTA", true));
                int PAR_Carencia = Convert.ToInt32(DBHelper.LerParametro("FIN_CARENCIA", true));


                // bruto, descontos and acrescimos are SQL aliases that the loop below reads by
                // name. PAR_VlrJuros is placed as a literal column in its ToString form.
                string strSQL = "SELECT fn1_doc, fn1_emissao, fn1.cg1_contato, fn1.cc_cod, fn1.fn1_clfluxo, fn1.fn1_tipo, fn1_parc, fn1.fnb_cod, cg6_cod, fn1_venc, fn1_vencreal, fn1_emissao, fn1_valor AS bruto, (fa7_vdesc + fn1_desconto) AS descontos, fn1_multa AS acrescimos, fn1_num, fn1_empresa, fn1_fn2.num_titulo, ";
                strSQL += "fn1.tes_num, fn1.fa7_num, fn1.pv1_cod, fn1.tes_carteira, " + PAR_VlrJuros.ToString() + " as PAR_VlrJuros, fn1.fn1_dtbaixa, fn1.fn1_juros, fn1.fn1_vmulta, fn1.fn1_multabaixa, fn1.fn1_desconto, fn1.fn1_hist, fn1.fn1_motivo, tt.tab_desc as descricaoTipoTitulo ";
                strSQL += "FROM fn1 ";
                strSQL += "LEFT JOIN fn1_fn2 ON fn1_fn2.fnx_num = fn1.fn1_num AND fn1_fn2.fnx_empresa = fn1.fn1_empresa ";
                strSQL += "LEFT JOIN st_tipotitulo tt on tt.tab_cod = fn1.fn1_tipo ";
                strSQL += "WHERE ";
                //Verifica se deve recuperar os títulos somente da empresa logada. Para clientes que utilizam filiais externas
                if (DBHelper.LerParametro("PDV_RECEBIMENTO_VENDA_PRAZO_POR_LOJA", true) == "2")
                {
                    // Limits the list to the company passed in. With the default filial of 0, the
                    // list only includes rows whose fn1_empresa is 0.
                    strSQL += "fn1_empresa = " + filial.ToString() + " AND ";
                }
                //Verificar se recupera somente o tipo titulo atrelado ao parâmetro VP_TIPOTITULO, caso o de cima seja diferente de 2
                if (DBHelper.LerParametro("PDV_RECEBIMENTO_VENDA_PRAZO_TITULO_PADRAO", true) == "1")
                {
                    // The parameter value is pasted in as an unquoted literal after fn1_tipo =.
                    string tipodetitulo = DBHelper.LerParametro("VP_TIPOTITULO", true);
                    strSQL += "fn1_tipo = " + tipodetitulo + " AND ";
                }

                strSQL += "fn1.cg1_cod = " + codigocliente.ToString() + " AND ";

                if (titulosbaixar != "")
                {
                    strSQL += "fn1_num in(" + titulosbaixar + ") AND ";
                }

                // Open means no settlement date, not invoiced, and a cg6_cod other than -1. The
                // due-date order determines the payment order in BaixaTitulos.
                strSQL += "fn1_dtbaixa IS NULL AND fn1.fatura = 0 AND fn1.cg6_cod <> -1 ";
                strSQL += "ORDER BY fn1_vencreal ";

                //Efetua a consulta 
                using (var cst = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(strSQL, cst))
                    {
                        //Verifica se há conteúdo no retorno
                        if (DBHelper.HasRow(reader))
                        {
                            // The first pass maps each row without fees. Fines need totals across
                            // all the overdue rows, so they are applied in the two loops that
                            // follow.
                            while (reader.Read())
                            {
                                TitulosCliente t;

                                t = new TitulosCliente();

                                // Copies the parameters read above onto each title, so that a list
                                // sent back as JSON keeps the settings it was priced with.
                                t.PAR_VlrJuros = PAR_VlrJuros;
                                t.PAR_VlrMulta = PAR_VlrMulta;
                                t.PAR_TipoJuros = PAR_TipoJuros;
                                t.PAR_TipoMulta = PAR_TipoMulta;
                                t.PAR_Carencia = PAR_Carencia;
                                t.PAR_Juros = par_Juros;
                                t.PAR_Multa = par_Multa;
                                t.fn1_doc = reader.GetString(reader.GetOrdinal("fn1_doc"));
                                t.fn1_tipo = reader.GetString(reader.GetOrdinal("fn1_tipo"));
                                t.fn1_parc = reader.GetInt32(reader.GetOrdinal("fn1_parc"));
                                t.fn1_empresa = reader.GetInt32(reader.GetOrdinal("fn1_empresa"));
                                t.fn1_emissao = DBHelper.RecuperaCampoReader(reader, "fn1_emissao");
                                t.fn1_venc = DBHelper.RecuperaCampoReader(reader, "fn1_venc");
                                t.fn1_vencreal = DBHelper.RecuperaCampoReader(reader, "fn1_vencreal");
                                t.bruto = Util.Moeda(Util.gVgPt(Convert.ToDouble(DBHelper.RecuperaCampoReader(reader, "bruto"))), 2);
                                t.descontos = Util.Moeda(Util.gVgPt(Convert.ToDouble(DBHelper.RecuperaCampoReader(reader, "descontos"))), 2);
                                t.acrescimos = Util.Moeda(Util.gVgPt(Convert.ToDouble(DBHelper.RecuperaCampoReader(reader, "acrescimos"))), 2);
                                // Base net value before fees. Example: bruto 100, descontos 10 and
                                // acrescimos 5 give 95.
                                t.liquido = Util.Moeda(Util.gVgPt(t.bruto - t.descontos + t.acrescimos), 2);
                                t.fn1_num = Convert.ToInt64(DBHelper.RecuperaCampoReader(reader, "fn1_num"));
                                t.Id = Convert.ToInt64(DBHelper.RecuperaCampoReader(reader, "fn1_num"));
                                // Saved separately because the second fee loop overwrites
                                // acrescimos and still needs this original value to rebuild
                                // liquido.
                                t.acrescimos_calculo = Util.Moeda(Util.gVgPt(Convert.ToDouble(DBHelper.RecuperaCampoReader(reader, "acrescimos"))), 2);

                                if (!reader.IsDBNull(reader.GetOrdinal("descricaoTipoTitulo")))
                                {
                                    t.descricaoTipoTitulo = reader.GetString(reader.GetOrdinal("descricaoTipoTitulo")).Trim();
                                }

                                // Example: with fn1_vencreal on the 10th and 3 grace days the
                                // limit is the 13th. On the 13th the title is not overdue; from
                                // the 14th on it is.
                                DateTime Vencimento = Convert.ToDateTime(t.fn1_vencreal);
                                Vencimento = Vencimento.AddDays(PAR_Carencia);

                                if (Vencimento < DateTime.Now.Date)//Data com carência
                                {
                                    t.vencido = 1;
                                }
                                else
                                {
                                    t.vencido = 0;
                                }

                                // Both start at 0, so titles that are not overdue keep no fee.
                                t.taxa = 0;
                                t.vMulta = 0;
                                // A NULL from the LEFT JOIN turns into "" through ToString, and
                                // the title number then becomes 0.
                                if (reader["num_titulo"].ToString() != "")
                                {
                                    t.num_titulo = reader.GetInt64(reader.GetOrdinal("num_titulo"));
                                }
                                else
                                {
                                    t.num_titulo = 0;
                                }

                                t.marcado = 0;
                                t.tes_num = Convert.ToInt64(DBHelper.RecuperaCampoReader(reader, "tes_num"));
                                t.fa7_num = Convert.ToInt64(DBHelper.RecuperaCampoReader(reader, "fa7_num"));
                                t.tes_carteira = DBHelper.RecuperaCampoReader(reader, "tes_carteira");
                                t.pv1_cod = Convert.ToInt64(DBHelper.RecuperaCampoReader(reader, "pv1_cod"));
                                t.cg6_cod = Convert.ToInt64(DBHelper.RecuperaCampoReader(reader, "cg6_cod"));
                                t.fnb_cod = DBHelper.RecuperaCampoReader(reader, "fnb_cod");
                                t.cc_cod = DBHelper.RecuperaCampoReader(reader, "cc_cod");
                                t.fn1_clfluxo = DBHelper.RecuperaCampoReader(reader, "fn1_clfluxo");
                                lstRetorno.Add(t);
                                t.AlimentaValoresCorrentes(reader);
                            }

                            //Loop para ajustar as informações a serem apresentadas
                            for (i = 0; i < lstRetorno.Count; i++)
                            {
                                // The first pass prices each overdue title on its own and builds
                                // the totals used for spreading the fine: vlrMulta adds up the
                                // fines and PAR_CaculoParaMulta adds up the net values without
                                // fine.
                                vlrmultaTitulo = 0;
                                vlrJurosTitulo = 0;

                                //Calcula a multa e/ou juros
                                if (lstRetorno[i].vencido == 1)
                                {
                                    //Multa
                                    if (par_Multa != 0)
                                    {
                                        // The fine is based on the face value bruto and the due
                                        // date, with the grace days, type and amount from the
                                        // parameters.
                                        vlrmultaTitulo = Util.Moeda(clsGeral.Calcular_ValorMulta(lstRetorno[i].bruto, Convert.ToDateTime(lstRetorno[i].fn1_vencreal), true, lstRetorno[i].fn1_num, lstRetorno[i].fn1_parc, par_Multa, PAR_VlrMulta, PAR_TipoMulta, PAR_Carencia), 2);
                                    }

                                    //Juros
                                    if (Juros)
                                    {
                                        // Interest is also based on bruto and counts from
                                        // fn1_vencreal to now. It is kept in taxa and not in
                                        // liquido until the second pass.
                                        vlrJurosTitulo = Util.Moeda(clsGeral.Calcular_Juros(lstRetorno[i].bruto, Convert.ToDateTime(lstRetorno[i].fn1_vencreal), PAR_VlrJuros, DateTime.Now), 2);
                                    }

                                    vlrMulta += vlrmultaTitulo;
                                    // vMulta is still 0 at this point, so this adds the title's
                                    // base liquido to the total.
                                    PAR_CaculoParaMulta = Util.Moeda(PAR_CaculoParaMulta + Util.Moeda(lstRetorno[i].liquido - lstRetorno[i].vMulta, 4), 2);
                                }

                                //Atualiza lista
                                lstRetorno[i].vMulta = vlrmultaTitulo;
                                lstRetorno[i].taxa = vlrJurosTitulo;
                                // Here liquido includes the title's own fine but not the interest.
                                // The second pass subtracts vMulta again to recover the base
                                // value.
                                lstRetorno[i].liquido = Util.Moeda(lstRetorno[i].bruto - lstRetorno[i].descontos + lstRetorno[i].acrescimos + lstRetorno[i].vMulta, 2);
                            }

                            //Por fim, nova varredura para aplicar os valores com rateio
                            for (i = 0; i < lstRetorno.Count; i++)
                            {
                                vlrmultaTitulo = 0;
                                vlrJurosTitulo = 0;

                                // Spreads the total fine over the overdue titles in proportion to
                                // each base liquido. The check on PAR_CaculoParaMulta avoids
                                // dividing by zero when all overdue bases add up to 0.
                                if (lstRetorno[i].vencido == 1 && PAR_CaculoParaMulta != 0)
                                {
                                    //Faz rateio de correção
                                    par_JurosMulta = Util.Moeda(Util.Moeda(lstRetorno[i].liquido - lstRetorno[i].vMulta, 4) / PAR_CaculoParaMulta * 100, 4);
                                    par_JurosMulta = Util.Moeda(vlrMulta * par_JurosMulta / 100, 2);

                                    // acrescimos becomes the fine share plus interest plus the
                                    // stored increase, and is shown as the title's total increase.
                                    lstRetorno[i].acrescimos = Util.Moeda(par_JurosMulta, 2) + Util.Moeda(lstRetorno[i].taxa + lstRetorno[i].acrescimos, 5);
                                    lstRetorno[i].vMulta = Util.Moeda(par_JurosMulta, 2);

                                    vlrJuros += par_JurosMulta;
                                    // Final net value is bruto + interest + fine share + original
                                    // increase - discounts. Example: 100 + 1 + 2.50 + 0 - 0 gives
                                    // 103.50.
                                    lstRetorno[i].liquido = Util.Moeda((Util.Moeda(lstRetorno[i].bruto, 4) + Util.Moeda(lstRetorno[i].taxa, 4) + par_JurosMulta) + Util.Moeda(lstRetorno[i].acrescimos_calculo, 4) - Util.Moeda(lstRetorno[i].descontos, 4), 2);
                                }
                            }
                        }
                        else
                        {
                            // With no rows, lstRetorno stays empty and an empty list is returned.
                            TitulosCliente t = new TitulosCliente();
                            t.retorno = 1;
                        }

                        Util.CriarLog("Títulos Cliente (" + codigocliente.ToString() + "): " + JsonConvert.SerializeObject(lstRetorno));
                    }
                }

                // Titles that are not overdue keep liquido = bruto - descontos + acrescimos.
                return lstRetorno;
            }
            catch (Exception ex)
            {
                // Any error, such as a failed parameter conversion or a column of an unexpected
                // type, is logged and null is returned.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                return null;
            }
        }

        /// <summary>
        /// Runs the given SQL text as is and maps its rows. The query must return every column that
        /// ConstruirTitulos reads. Errors in opening the connection or reader are rethrown, while
        /// mapping errors are logged inside ConstruirTitulos.
        /// </summary>
        public static List<TitulosCliente> LocalizarPorQuery(string query)
        {
            List<TitulosCliente> lstRetorno = new List<TitulosCliente>();

            try
            {
                using (var cst = DBHelper.ConexaoBD())
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(query, cst))
                    {
                        lstRetorno = ConstruirTitulos(reader);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return lstRetorno;
        }

        /// <summary>
        /// Maps rows without calculating fees: liquido, vencido, taxa and the PAR_ fields other
        /// than PAR_VlrJuros keep their defaults. If a row fails, the error is logged and the
        /// titles read up to that point are returned.
        /// </summary>
        private static List<TitulosCliente> ConstruirTitulos(IDataReader reader)
        {
            List<TitulosCliente> lstRetorno = new List<TitulosCliente>();
            try
            {
                while (reader.Read())
                {
                    TitulosCliente t = new TitulosCliente();
                    t.fn1_doc = reader.GetString(reader.GetOrdinal("fn1_doc"));
                    t.fn1_emissao = DBHelper.RecuperaCampoReader(reader, "fn1_emissao");
                    t.fn1_parc = reader.GetInt32(reader.GetOrdinal("fn1_parc"));
                    t.bruto = reader.GetDouble(reader.GetOrdinal("bruto"));
                    t.descontos = reader.GetDouble(reader.GetOrdinal("descontos"));
                    t.acrescimos = reader.GetDouble(reader.GetOrdinal("acrescimos"));
                    // GetInt32 and GetDouble need columns whose database types match. num_titulo
                    // is read only when it is not NULL and otherwise stays 0.
                    t.Id = reader.GetInt32(reader.GetOrdinal("fn1_num"));
                    t.fn1_num = reader.GetInt32(reader.GetOrdinal("fn1_num"));
                    t.fn1_empresa = reader.GetInt32(reader.GetOrdinal("fn1_empresa"));
                    t.fn1_vencreal = DBHelper.RecuperaCampoReader(reader, "fn1_vencreal");
                    if (reader["num_titulo"].ToString() != "")
                    {
                        t.num_titulo = reader.GetInt32(reader.GetOrdinal("num_titulo"));
                    }

                    t.tes_num = reader.GetInt32(reader.GetOrdinal("tes_num"));
                    t.fa7_num = reader.GetInt32(reader.GetOrdinal("fa7_num"));
                    t.tes_carteira = reader.GetInt32(reader.GetOrdinal("tes_carteira"));
                    t.PAR_VlrJuros = reader.GetDouble(reader.GetOrdinal("PAR_VlrJuros"));
                    t.AlimentaValoresCorrentes(reader);
                    lstRetorno.Add(t);
                }
            }
            catch (Exception ex)
            {
                // Does not rethrow, so LocalizarPorQuery's caller gets a partial or empty list and
                // not an exception.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }

            return lstRetorno;
        }
    }
}
