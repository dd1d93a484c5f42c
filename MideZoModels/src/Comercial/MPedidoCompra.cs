/*
 * Holds one header record keyed by Cm11_Num and Cm11_Empresa, with its item rows in
 * MItensPedidoCompra; each MPedidoCompraItens repeats that same key pair. The class has only
 * settable properties, so nothing keeps header and item keys in step or derives header values from
 * the items. Unset dates stay DateTime.MinValue and unset numbers stay zero, so a missing value
 * looks the same as a real zero or the minimum date.
 */
using System;
using System.Collections.Generic;

namespace MideZo.Models.Comercial
{
    public class MPedidoCompra
    {
        /// <summary>
        /// Not initialized, so it is null on a new instance; code must assign a list before adding
        /// items or enumerating, or it throws NullReferenceException.
        /// </summary>
        public List<MPedidoCompraItens> MItensPedidoCompra { get; set; }
        /// <summary>
        /// Cm11_Num with Cm11_Empresa is the pair repeated on every item row and on
        /// MDadosFinanceiro.
        /// </summary>
        public long Cm11_Num { get; set; }
        public int Cm11_Empresa { get; set; }
        public int Fn4_Cod { get; set; }
        public long Cg2_Cod { get; set; }
        public int Cg9_Cod { get; set; }
        public DateTime Cm11_DtEntrega { get; set; }
        public DateTime Cm11_DtFat { get; set; }
        public decimal Cm11_Desconto { get; set; }
        public DateTime Cm11_Data { get; set; }
        /// <summary>
        /// A string, while Cmd_Num2 is an int; they are separate properties and nothing converts
        /// one into the other.
        /// </summary>
        public string Cmd_Num { get; set; }
        /// <summary>
        /// Stored as assigned; the class never sums it from MItensPedidoCompra, so it holds
        /// whatever the caller puts there.
        /// </summary>
        public decimal Cm11_Total { get; set; }
        public string Cm11_Obs { get; set; }
        public bool Cm11_Export { get; set; }
        public bool Cm11_Bonificacao { get; set; }
        public decimal Cm11_Frete { get; set; }
        public decimal Cm11_Despesa { get; set; }
        public int Cm11_Transp { get; set; }
        public int Ctc_Cod { get; set; }
        public bool Cm11_Mult { get; set; }
        public string Cm11_CondPagtos { get; set; }
        public string Cm11_Prazo { get; set; }
        public decimal Cm11_DescontoAvulso { get; set; }
        public decimal Cm11_IpiAvulso { get; set; }
        public string Cm11_Area { get; set; }
        public bool Cm11_Impresso { get; set; }
        public bool Cm11_ImpressoWeb { get; set; }
        public decimal Cm11_DiasGiro { get; set; }
        /// <summary>
        /// A bool, so only two states can be held despite the name.
        /// </summary>
        public bool Cm11_TipoFrete { get; set; }
        public string Fnb_Cod { get; set; }
        public string Fn2_Tipo { get; set; }
        public int Cc_Cod { get; set; }
        public string Fn2_ClFluxo { get; set; }
        public int Cm11_Controle { get; set; }
        public string Cm11_User { get; set; }
        /// <summary>
        /// Non-nullable like the other dates here, so "no date" can only show up as
        /// DateTime.MinValue.
        /// </summary>
        public DateTime Cm11_DataBloq { get; set; }
        public string Cg1_EndCobranca { get; set; }
        public long Fa7_Num { get; set; }
        public string Fa7_Serie { get; set; }
        public int Fa7_Empresa { get; set; }
        public DateTime Fa7_Emis { get; set; }
        public int Cm11_NumBonif { get; set; }
        public bool Cm11_EmpBonif { get; set; }
        public decimal Cm11_DescFinanceiro { get; set; }
        public int Cen_Codigo { get; set; }
        public int Cod_Pre_Compra { get; set; }
        public int Pv1_Cod { get; set; }
        public int Pv1_Empresa { get; set; }
        public bool Cm11_Aglutinado { get; set; }
        public int Cm11_NumAglutina { get; set; }
        public string Cmd_Serie { get; set; }
        public string Cmd_Modelo { get; set; }
        public DateTime Cmd_Emissao { get; set; }
        public int Cmd_Num2 { get; set; }
        public int Cm11_PrazoEntrega { get; set; }
        public decimal Cm11_BonificacaoTotal { get; set; }
        public int Cm11_TipoDoc { get; set; }
        public int Ctc_Empresa { get; set; }
        public int Cm11_TurnoEntrega { get; set; }
        public bool Nf_Pendente { get; set; }
        public bool Cm11_GeraExpedicao { get; set; }
        /// <summary>
        /// Kept as a free string rather than a time type, so its format is whatever the writer
        /// supplied.
        /// </summary>
        public string Cm11_HrEntrega { get; set; }
        /// <summary>
        /// Starts at 9999 rather than 0, so a record built without setting this field still carries
        /// 9999.
        /// </summary>
        public int Cm11_UsuarioInclusao { get; set; } = 9999;
    }
}
