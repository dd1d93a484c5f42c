/*
 * Stores whether a humanized NFC-e rejection message applies in contingency, keyed by the
 * message's rejection code and error type in erros_humanizados_tipo_nfce. RecuperaMensagemNFCe
 * reads the row for a MensagemHumanizada. ImportarIoty uses that lookup to carry over the stored
 * current values before saving. Gravar saves through BaseModel.Salvar with a filter on the code
 * and type pair, and ExcluirVinculados removes every row for that same pair.
 */
using LinearMonitorCommons.Model;
using System.Data;
using EvneNex.DB;

namespace MideZo.Model.Interno
{
    class MensagemHumanizadaNFCe : BaseModel
    {
        /// <summary>
        /// Shared by the instance table name and the static delete, which has no instance to read
        /// NomeTabela from.
        /// </summary>
        private const string NOME_TABELA = "erros_humanizados_tipo_nfce";
        public MensagemHumanizada MensagemHumanizada { get; set; }
        public bool Contingencia { get; set; }

        public MensagemHumanizadaNFCe()
        {
            NomeTabela = NOME_TABELA;
            // Rows are identified by the rejeicao and err_tipo pair used in Gravar's filter, not
            // by a generated id.
            IdAutoIncrement = false;
        }

        public static void ExcluirVinculados(MensagemHumanizada mensagemHumanizada)
        {
            // Both values are placed straight into the SQL text, so Codigo and TipoErro.Id must be
            // set; a null TipoErro throws before any query runs.
            ExecutaQuery($"DELETE FROM {NOME_TABELA} WHERE rejeicao ={mensagemHumanizada.Codigo} AND err_tipo = {mensagemHumanizada.TipoErro.Id} ;");
        }
        public static void ImportarIoty(MensagemHumanizadaNFCe mensagemHumanizadaNfce)
        {
            var mensagemExiste = RecuperaMensagemNFCe(mensagemHumanizadaNfce);

            if (mensagemExiste != null)
            {
                // Only a found row changes the record before saving: Id becomes 1 and
                // camposCorrentes comes from the stored row. Gravar later overwrites Id with the
                // rejection code either way.
                mensagemHumanizadaNfce.Id = 1;
                mensagemHumanizadaNfce.camposCorrentes = mensagemExiste.camposCorrentes;
            }

            mensagemHumanizadaNfce.Gravar();
        }

        public void Gravar()
        {
            campos.Clear();
            campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = "rejeicao", Valor = MensagemHumanizada.Codigo, TipoDado = "Integer" });
            campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = "err_tipo", Valor = MensagemHumanizada.TipoErro.Id, TipoDado = "Integer" });
            // Contingencia is a bool sent with type Integer, and RecuperaMensagemNFCe reads it
            // back with GetBoolean.
            campos.Add(new LinearMonitorCommons.Model.Campo() { Nome = "contingencia", Valor = Contingencia, TipoDado = "Integer" });

            base.Salvar(this, $"rejeicao={MensagemHumanizada.Codigo} and err_tipo={MensagemHumanizada.TipoErro.Id}");
            // After saving, Id holds the rejection code rather than a value returned by Salvar;
            // for example, code 539 leaves Id = 539.
            Id = MensagemHumanizada.Codigo;
        }

        public static MensagemHumanizadaNFCe RecuperaMensagemNFCe(MensagemHumanizadaNFCe mensagem)
        {
            return RecuperaMensagemNFCe(mensagem.MensagemHumanizada);
        }
    
        public static MensagemHumanizadaNFCe RecuperaMensagemNFCe(MensagemHumanizada mensagem)
        {
            using (var con = DBHelper.ConexaoBD(BancoConexao.velrivel))
            using (var reader = DBHelper.RecuperaReader($"select contingencia from erros_humanizados_tipo_nfce where rejeicao = {mensagem.Codigo} and err_tipo = {mensagem.TipoErro.Id}", con))
            {

                // No matching row returns null, which makes ImportarIoty save without copying any
                // stored values.
                if (!reader.Read())
                {
                    return null;
                }
                else
                {
                    // The result keeps the caller's MensagemHumanizada instance; only contingencia
                    // comes from the row.
                    MensagemHumanizadaNFCe erroHumanizado = new MensagemHumanizadaNFCe
                    {
                        MensagemHumanizada = mensagem,
                        Contingencia = reader.GetBoolean(reader.GetOrdinal("contingencia"))
                    };

                    erroHumanizado.AlimentaValoresCorrentes(reader);

                    return erroHumanizado;
                }
            }
        }
    }
}
