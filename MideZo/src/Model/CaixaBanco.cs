/*
 * Builds and saves bank-cash movements in table fn5, reusing fields inherited from Financeiro.
 * BuildFromContasReceber copies a receivable into a new instance. Gravar then takes the next
 * fn5_num itself, because the key is not auto-increment, saves the row, and on success writes a
 * CaixaBancoControle built from the same instance. Localizar reads back only the number and
 * company of a movement linked to a receivable.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;
using System.Data;
using EvneNex.DB;

namespace MideZo.Model
{
    public class CaixaBanco : Financeiro
    {
        public DateTime Data { get; set; }
        public char RecPag { get; set; }
        public DateTime DataDocumento { get; set; }
        public long ContasReceberNumero { get; set; }
        public DateTime DataDigitacao { get; set; }
        public long ContasReceberParcela { get; set; }
        public string TipoMovimentacao { get; set; }

        public CaixaBanco()
        {
            NomeTabela = "fn5";
            NomeCampoId = "fn5_num";
            IdAutoIncrement = false;
        }

        /// <summary>
        /// Unlike the other models here, campos is not cleared first. A second call on the same
        /// instance adds the columns again.
        /// </summary>
        public bool Gravar()
        {
            campos.Add(new Campo("CG6_Cod", BancoCodigo, "Integer"));
            campos.Add(new Campo("Fn5_Doc", Documento));
            campos.Add(new Campo("Fn5_Data", Data, "DateTime"));
            campos.Add(new Campo("Fn5_RECPAG", RecPag));
            campos.Add(new Campo("Fn5_Hist", Historico));
            campos.Add(new Campo("Fn5_Valor", Valor, "Decimal"));
            campos.Add(new Campo("FnB_Cod", NaturezaCodigo));
            campos.Add(new Campo("Fn5_Tipo", TipoMovimentacao));
            campos.Add(new Campo("Fn5_DtDoc", DataDocumento, "Date"));
            campos.Add(new Campo("FN1_NUM", ContasReceberNumero, "Integer"));
            campos.Add(new Campo("FN1_PARC", ContasReceberParcela, "Integer"));
            campos.Add(new Campo("FN5_EMPRESA", EmpresaCodigo, "Integer"));
            campos.Add(new Campo("cc_cod", CentroCustoCodigo, "Integer"));
            campos.Add(new Campo("fn5_dtdigitacao", DataDigitacao, "Date"));

            // The key comes from Util.ProximoCodigo just before saving, and its column is appended
            // last. Id is then set from Numero whatever Salvar returns.
            Numero = Util.ProximoCodigo(NomeTabela, NomeCampoId);
            campos.Add(new Campo("Fn5_Num", Numero, "Integer"));
            Salvar(this);

            Id = Numero;

            // The control record is written only after a positive number has been assigned, so it
            // can refer to this movement.
            if (Id > 0)
                GravarCaixaBancoControle();

            return Id > 0;
        }

        private void GravarCaixaBancoControle()
        {
            CaixaBancoControle controle = CaixaBancoControle.BuildFromCaixaBanco(this);
            // Origem is set to 1 only for movements linked to a receivable (ContasReceberNumero >
            // 0). Otherwise BuildFromCaixaBanco's value is kept.
            if (ContasReceberNumero > 0)
                controle.Origem = 1;

            controle.Gravar();
        }

        #region Métodos Estáticos

        public static CaixaBanco Localizar(long contasReceberNumero, int empresaCodigo)
        {
            // Both values are formatted straight into the SQL text. The result holds only Numero
            // and EmpresaCodigo.
            var query = "select fn5_num,fn5_empresa from fn5 where ";
            query += string.Format("fn1_num = {0} and fn5_empresa = {1}", contasReceberNumero, empresaCodigo);

            using (IDbConnection conn = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
            using (IDataReader dr = DBHelper.RecuperaReader(query, conn))
            {
                // Only the first matching row is used. With no match the method returns null, so
                // callers must check for it.
                if (dr.Read())
                {
                    // All other properties of this instance keep their defaults.
                    return new CaixaBanco
                    {
                        Numero = dr.GetInt64(dr.GetOrdinal("fn5_num")),
                        EmpresaCodigo = dr.GetInt32(dr.GetOrdinal("fn5_empresa"))
                    };
                }
            }

            return null;
        }

        public static CaixaBanco BuildFromContasReceber(ContasReceber receber)
        {
            // Valor is taken from the receivable's net value, not its gross value. RecPag and
            // TipoMovimentacao are fixed for every movement built here.
            CaixaBanco caixa = new CaixaBanco
            {
                BancoCodigo = receber.BancoCodigo,
                Documento = receber.Documento,
                RecPag = 'E',
                Historico = receber.Historico,
                Valor = receber.ValorLiquido,
                NaturezaCodigo = receber.NaturezaCodigo,
                ContasReceberNumero = receber.Numero,
                ContasReceberParcela = receber.Parcela,
                EmpresaCodigo = receber.EmpresaCodigo,
                CentroCustoCodigo = receber.CentroCustoCodigo,
                TipoMovimentacao = "4"
            };

            // The three dates are filled only when the receivable has a settlement date. Otherwise
            // they remain default(DateTime), year 1.
            if (receber.Databaixa.HasValue)
            {
                caixa.DataDigitacao = caixa.Data = caixa.DataDocumento = receber.Databaixa.Value;
            }
            return caixa;
        }

        #endregion Métodos Estáticos
    }
}
