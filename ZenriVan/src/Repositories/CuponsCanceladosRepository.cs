/*
 * Installs a MySQL trigger on logcancel that copies qualifying cancellations into each
 * integration's pending cancellation queue. The trigger is built only when NOME_TRIGGER does not
 * exist yet. Its body therefore reflects the integrations passed on that first call, and later
 * calls with a different set leave it unchanged.
 */
using MySql.Data.MySqlClient;
using System.Collections.Generic;
using EvneNex.DB;
using EvneNex.Services;
using ZenriVan.Enums;
using ZenriVan.Interfaces;
using ZenriVan.Models;

namespace ZenriVan.Repositories
{
    public class CuponsCanceladosRepository : ICuponsCanceladosRepository
    {
        private readonly IFilaRepository<FilaCancelamento> _filaRepository;
        private const string NOME_TRIGGER = "tg_logcancel_after_insert";

        public CuponsCanceladosRepository(IFilaRepository<FilaCancelamento> filaRepository)
        {
            _filaRepository = filaRepository;
        }

        public void CriarTriggerCancelamentosIntegracao(IEnumerable<TipoIntegracao> integracoesPresentes)
        {
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.PDV))
            {
                bool triggerExistente = DBHelper.TriggerExistente(NOME_TRIGGER, conexao);
                if (!triggerExistente)
                {
                    string dropTrigger = $"DROP TRIGGER IF EXISTS {NOME_TRIGGER}";

                    string createTrigger = $@"CREATE TRIGGER `{NOME_TRIGGER}` AFTER INSERT ON `logcancel` FOR EACH ROW BEGIN IF NEW.tipo = 6 AND (NEW.tipocancel = 0 OR NEW.tipocancel = 3) THEN ";
                    foreach (var integracaoPresente in integracoesPresentes)
                    {
                        // CriarFila creates the queue table before its name is written into the
                        // trigger body.
                        var tabelaCancelamentos = _filaRepository.CriarFila(TipoFila.pendentes, integracaoPresente, "cancelamentos");
                        // Each queue row gets the store in loja and a composite key in coupon. For
                        // example, empresa 7, caixa 2 and cupom 1534 give LJ007DT, then the row's
                        // data value, then CX2RV1534. REPLACE relies on the queue's unique index,
                        // so a repeated cancellation overwrites the row rather than adding a
                        // second one.
                        createTrigger += $"REPLACE INTO {tabelaCancelamentos} (loja, coupon) VALUES(new.empresa, CONCAT('LJ',LPAD(CAST(new.empresa AS UNSIGNED),3,'0'),'DT',new.data,'CX',new.caixa,'RV',new.cupom)); ";
                    }

                    createTrigger += @"END IF; END";
                    DBHelper.ExecutaInstrucaoSQL("DROP TRIGGER IF EXISTS mercafacil_after_cancelamentos_insert", false, conexao);
                    DBHelper.ExecutaInstrucaoSQL(dropTrigger);
                    DBHelper.ExecutaInstrucaoSQL(createTrigger);
                }
            }
        }
    }
}
