/*
 * Stores the payment-method conditions of a Scanntech promotion, one promocao_formasPagto row per
 * payment method and bin. The constructor copies company, promotion id and the payment-method list
 * from a ScanntechPromocao. Gravar walks that list and reuses this object's properties and campos
 * for each row. For each row it deletes any matching active row, saves a new one and records an
 * audit entry.
 */
using MideZo.Model.Scanntech;
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using EvneNex.DB;

namespace MideZo.Model
{
    public class PromocaoFormasPago : BaseModel
    {
        #region Propriedades
        public long IdPromocaoScanntech { get; set; }
        public int EmpresaCodigo { get; set; }
        public int CodigoTipoPagamento { get; set; }
        public string Descricao { get; set; }
        public string CodigoMoeda { get; set; }
        public string Bins { get; set; }
        public List<ScanntechPromocaoFormasPago> FormasPagamento { get; set; }

        #endregion

        #region Metodos
        public PromocaoFormasPago()
        {
            NomeTabela = "promocao_formasPagto";
            NomeCampoId = "codigo";
        }

        public PromocaoFormasPago(ScanntechPromocao scanntechPromocao)
            : this()
        {
            EmpresaCodigo = scanntechPromocao.EmpresaCodigo;
            IdPromocaoScanntech = scanntechPromocao.IdPromocao;
            FormasPagamento = scanntechPromocao.Detalhes.Condicoes.formasPago;
        }

        public bool Gravar()
        {
            try
            {
                // A null list writes nothing and still returns true; a payment method with no bins
                // also writes nothing.
                if (FormasPagamento != null)
                {
                    foreach (var formaPagamento in FormasPagamento)
                    {
                        foreach (var carteirinha in formaPagamento.Bins)
                        {
                            // The properties are overwritten for every bin, so after Gravar they
                            // hold the values of the last row written.
                            CodigoTipoPagamento = formaPagamento.CodigoTipoPagamento;
                            CodigoMoeda = formaPagamento.CodigoMoeda;
                            Descricao = Util.ObrigaAlfa(formaPagamento.Descricao.Replace("'", ""));
                            Bins = carteirinha;

                            campos.Clear();
                            campos.Add(new Campo("id_promocao_scanntech", IdPromocaoScanntech, "Integer"));
                            campos.Add(new Campo("empresa", EmpresaCodigo, "Integer"));
                            campos.Add(new Campo("CodigoTipoPagamento", CodigoTipoPagamento, "String"));
                            campos.Add(new Campo("CodigoMoeda", CodigoMoeda, "String"));
                            campos.Add(new Campo("Bins", Bins, "String"));

                            if (String.IsNullOrEmpty(Descricao))
                            {
                                campos.Add(new Campo("descricao", ""));
                            }
                            else
                            {
                                // Descriptions longer than 255 characters are cut to the first 255
                                // before special characters are handled.
                                campos.Add(new Campo("descricao", LinearMonitorCommons.DB.DBHelper.TrataCaracteresEspeciaisBD(Descricao.Substring(0, Descricao.Length > 255 ? 255 : Descricao.Length))));
                            }

                            // The delete result is not checked, so a failed delete still goes on
                            // to the save.
                            DeletaRegistroExistente();
                            Salvar(this);
                            Auditoria("Promoção Scanntech - Formas Pagamento", "Inclusão", "Id Scanntech: " + IdPromocaoScanntech.ToString(), "", EmpresaCodigo);
                        }
                    }
                }
                return true;
            }
            catch (Exception)
            {
                // Any exception ends the loops and returns false; rows saved before it stay
                // written.
                return false;
            }
        }

        private bool DeletaRegistroExistente()
        {
            try
            {
                // Backslashes are doubled first and quotes second, so the bin lands in the delete
                // statement as a literal string.
                var binsSeguro = Bins?.Replace("\\", "\\\\").Replace("'", "''");
                EvneNex.DB.DBHelper.ExecutaInstrucaoSQL($"DELETE FROM promocao_formaspagto WHERE ativo = 1 AND empresa = {EmpresaCodigo} AND id_promocao_scanntech = '{IdPromocaoScanntech}' AND CodigoTipoPagamento = {CodigoTipoPagamento} AND bins = '{binsSeguro}'");
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
        #endregion

    }
}
