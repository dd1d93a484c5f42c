/*
 * Subsidy data attached to a purchase order, stored in table `cm11_ac1` under the order number.
 * Gravar first reads `cg2_contato` and `cg2_cpf` from `cg2_tel` for ResponsibleId and closes that
 * connection. It then rebuilds the field list with the order number, the company, the payload's
 * ids and those two texts, and saves through Salvar. Failures are logged with the method identity
 * and rethrown.
 */
using System;
using System.Data;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using System.Web;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Model.Scudra
{
    [DataContract]
    public class Subsidy : BaseModel
    {
        [DataMember(Name = "responsibleId")]
        public int ResponsibleId { get; set; }

        [DataMember(Name = "buyerId")]
        public int BuyerId { get; set; }

        [DataMember(Name = "launchTypeId")]
        public int LaunchTypeId { get; set; }

        [DataMember(Name = "formOfPaymentId")]
        public int FormOfPaymentId { get; set; }

        [DataMember(Name = "paymentConditionId")]
        public int PaymentConditionId { get; set; }

        [DataMember(Name = "tradingConditionId")]
        public int TradingConditionId { get; set; }

        [IgnoreDataMember]
        public int CompanyId { get; set; }

        [IgnoreDataMember]
        public int SupplierId { get; set; }

        [IgnoreDataMember]
        public int TradeAgreementId { get; set; }

        /// <summary>
        /// Targets `cm11_ac1` keyed by `cm11_num`; since IdAutoIncrement is false, Gravar supplies
        /// that key itself from codigoPedido.
        /// </summary>
        public Subsidy() : base(){
            this.NomeTabela = "cm11_ac1";
            this.NomeCampoId = "cm11_num";
            this.IdAutoIncrement = false;
        }

        public void Gravar(long codigoPedido, int codigoEmpresa)
        {
            try
            {
                string resp = "";
                string cpfresp = "";
                string csql = string.Format("SELECT cg2_contato, cg2_cpf FROM cg2_tel WHERE cg2_chave = {0}", ResponsibleId);

                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.Origem))
                {
                    using (IDataReader dr = DBHelper.RecuperaReader(csql, conn))
                    {
                        // With no matching row both texts stay empty and are saved that way; a
                        // NULL in either column makes GetString throw, which reaches the catch
                        // below.
                        if (dr.Read())
                        {
                            resp = dr.GetString(0);
                            cpfresp = dr.GetString(1);
                        }
                    }
                }

                // Clearing first keeps fields from an earlier save on the same instance out of
                // this one.
                campos.Clear();
                campos.Add(new EvneNex.Model.Campo("cm11_num", codigoPedido, EvneNex.Model.TipoCampo.Integer));
                campos.Add(new EvneNex.Model.Campo("cm11_empresa", codigoEmpresa, EvneNex.Model.TipoCampo.Integer));
                campos.Add(new EvneNex.Model.Campo("st_tipolancamento", LaunchTypeId, EvneNex.Model.TipoCampo.Integer));
                campos.Add(new EvneNex.Model.Campo("cg2_chave", ResponsibleId, EvneNex.Model.TipoCampo.Integer));
                campos.Add(new EvneNex.Model.Campo("fn4_cod", FormOfPaymentId, EvneNex.Model.TipoCampo.Integer));
                campos.Add(new EvneNex.Model.Campo("st_tipotitulo", PaymentConditionId, EvneNex.Model.TipoCampo.Integer));
                campos.Add(new EvneNex.Model.Campo("st_condicaonegociacao", TradingConditionId, EvneNex.Model.TipoCampo.Integer));
                campos.Add(new EvneNex.Model.Campo("cg9_cod", BuyerId, EvneNex.Model.TipoCampo.Integer));
                campos.Add(new EvneNex.Model.Campo("ac1_resp", resp, EvneNex.Model.TipoCampo.String));
                campos.Add(new EvneNex.Model.Campo("ac1_cpfresp", cpfresp, EvneNex.Model.TipoCampo.String));
                Salvar(this);
            }
            catch (Exception ex)
            {
                // Logs with the current method's identity, then the bare throw rethrows with the
                // original stack trace.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }
    }
}
