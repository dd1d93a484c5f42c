/*
 * Saves NPS survey answers from the store checkout into nps_frentedeloja_dados.
 * TabelaNpsFrenteDeLoja creates the table on first use by an instance and returns its name.
 * AdicionarTransacao calls it for each lookup and insert. Answers whose id is already stored are
 * skipped, so resending a list does not duplicate rows.
 */
using System.Collections.Generic;
using ZenriVan.Interfaces.NpsFrenteDeLoja;
using ZenriVan.Models.NpsFrenteDeLoja;
using MySql.Data.MySqlClient;
using EvneNex.DB;
using EvneNex.Extensions;

namespace ZenriVan.Repositories.NpsFrenteDeLoja
{
    public class NpsFrenteDeLojaRepository : INpsFrenteDeLojaRepository
    {
        /// <summary>
        /// Per-instance flag: every new repository runs the CREATE TABLE IF NOT EXISTS once more
        /// before its first use.
        /// </summary>
        private bool _criadaNps_frentedeloja_dados = false;

        public string TabelaNpsFrenteDeLoja()
        {


            if (!_criadaNps_frentedeloja_dados)
            {
                DBHelper.ExecutaInstrucaoSQL("CREATE TABLE IF NOT EXISTS `nps_frentedeloja_dados` ( " +
                                        "`id` CHAR(36) NULL DEFAULT NULL, " +
                                        "`loja` SMALLINT(3) NULL DEFAULT NULL, " +
                                        "`data` DATE NULL DEFAULT NULL, " +
                                        "`cupom` CHAR(6) NULL DEFAULT NULL, " +
                                        "`caixa` CHAR(3) NULL DEFAULT NULL, " +
                                        "`descricao_msg` VARCHAR(250) NULL DEFAULT NULL, " +
                                        "`pontuacao_cliente` SMALLINT(2) NULL DEFAULT NULL, " +
                                        "`pontuacao_nps` DECIMAL(16,3) NULL DEFAULT NULL, " +
                                        "`aplicacao` VARCHAR(10) NULL DEFAULT NULL) ");

                _criadaNps_frentedeloja_dados = true;
            }

            return "nps_frentedeloja_dados";
        }
        public bool AdicionarTransacao(List<Models.NpsFrenteDeLoja.NpsFrenteDeLoja> listaNps)
        {
            try
            {
                // An empty list counts as success without touching the database.
                if (listaNps.Count == 0)
                {
                    return true;
                }

                foreach (var nps in listaNps)
                {
                    // Looks up the answer's Guid in the id column. An empty result means it is not
                    // stored yet.
                    var resultado = DBHelper.LerNome(TabelaNpsFrenteDeLoja(), $"id = '{Escapar($"{nps.Guid}")}'", "id", "C");

                    if (string.IsNullOrEmpty(resultado))
                    {
                        // The insert has no column list, so the values must follow the table's
                        // column order from the CREATE TABLE above.
                        DBHelper.ExecutaInstrucaoSQL($"insert into {TabelaNpsFrenteDeLoja()} values('{Escapar($"{nps.Guid}")}', " +
                            $"'{Escapar($"{nps.Loja}")}', '{Escapar($"{nps.Data}")}', '{Escapar($"{nps.Cupom}")}', '{Escapar($"{nps.Caixa}")}', '{Escapar(nps.Descricao)}', " +                           
                            $"{nps.PontuacaoEscolhida}, '{Escapar(nps.PontuacaoNps.ToString().Replace(",", "."))}', '{Escapar($"{nps.NomeAplicacao}")}')");
                    }
                }

                return true;
            }
            catch (System.Exception e)
            {
                EvneNex.Util.CriarLog("Erro ao Inserir registro NPS Frente de Loja -- " + e.MensagemCompleta() + " " + e.StackTrace);
                return false;
            }
        }

        private static string Escapar(string valor) => valor == null ? null : MySqlHelper.EscapeString(valor);

    }
}
