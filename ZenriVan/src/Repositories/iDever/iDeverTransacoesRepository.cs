/*
 * Stores iDever transactions and the details of completed sales. Create, error, update and cancel
 * calls go to a TransacoesRepository set up for IDEVER, stamped with the current time, while
 * digital receipt flags, vouchers and discounts go to cupomdigital_idever, vouchers_idever and
 * descontos_idever. Each table is created on first use by an instance, and rows are written with
 * REPLACE INTO, so a repeat with the same unique key overwrites the earlier row.
 */
using EvneNex.DB;
using ZenriVan.Enums;
using ZenriVan.Enums.iDever;
using ZenriVan.Interfaces.iDever;
using ZenriVan.Models;
using ZenriVan.Models.iDever.Requests;
using MySql.Data.MySqlClient;
using System;
using System.Globalization;
using System.Linq;
using Newtonsoft.Json;

namespace ZenriVan.Repositories.iDever
{
    public class iDeverTransacoesRepository : IIDeverTransacoesRepository
    {
        /// <summary>
        /// Per-instance flags, so each new repository issues its CREATE TABLE IF NOT EXISTS
        /// statements again on first use.
        /// </summary>
        private bool _tabelaVouchersCriada = false;
        private bool _tabelaDescontosCriada = false;
        private bool _tabelaCupomDigitalCriada = false;
        private readonly TransacoesRepository _transacoesRepository;

        public iDeverTransacoesRepository()
        {
            _transacoesRepository = new TransacoesRepository(TipoIntegracao.IDEVER, "");
        }

        public bool CriarTransacao(int loja, string id, string rv, string caixa, string cpf, object response)
        {
            // The whole response object is stored as JSON in JsonRetorno.
            var jsonSerializado = JsonConvert.SerializeObject(response);
            // One timestamp feeds Data, DataRequisicao and HoraRequisicao so the three always
            // agree.
            var dataAgora = DateTime.Now;
            // New transactions start with status 0 and no error; Convert.ToInt16 throws
            // OverflowException for a store number above 32767.
            var transacao = new Transacao()
            {
                Data = dataAgora,
                DataRequisicao = dataAgora,
                HoraRequisicao = dataAgora.ToString("HH:mm:ss"),
                Id = id,
                Rv = rv,
                Caixa = caixa,
                Cpf = cpf,
                Loja = Convert.ToInt16(loja),
                JsonRetorno = jsonSerializado,
                Status = 0,
                PossuiErro = false
            };

            return _transacoesRepository.CriarTransacao(transacao);
        }

        public bool ErroTransacao(int loja, string id, string rv, string caixa)
        {
            return _transacoesRepository.ErroTransacao(loja, id, rv, caixa, DateTime.Now);
        }

        /// <summary>
        /// Overload that identifies the transaction by store and id alone.
        /// </summary>
        public bool ErroTransacao(int loja, string id)
        {
            return _transacoesRepository.ErroTransacao(loja, id, DateTime.Now);
        }

        public bool AtualizarTransacao(int loja, string id, string jsonResponse,
            StatusTransacao status, string cpf, bool indentificar)
        {
            // The status enum is passed on as its integer value.
            return _transacoesRepository.AtualizarTransacao(loja, id, DateTime.Now, jsonResponse, (int)status, cpf, indentificar);
        }
        
        public bool AtualizarTransacaoCancelamento(int loja, string id, string jsonResponse, TipoCancelamento tipo)
        {
            // The status is always Cancelado; the cancellation type is passed through as given.
            return _transacoesRepository.AtualizarTransacaoCancelamento(loja, id, DateTime.Now, jsonResponse, (int)StatusTransacao.Cancelado, tipo);
        }

        public bool ProcessarCupomDigital(ConclusaoVendaDto conclusao, string id, int loja)
        {
            CriarTabelaCupomDigital();

            // The date is written as yyyy-MM-dd into a DATETIME column, so its time part is
            // midnight; the unique (id, loja) index keeps one digital receipt row per transaction
            // and store.
            string comando = "REPLACE INTO `cupomdigital_idever` (`id`, `loja`, `data`, `rv`, `caixa`, `cupom_digital`) " +
                             $"VALUES ('{Escapar(id)}', '{loja}', '{conclusao.Data:yyyy-MM-dd}', '{Escapar(conclusao.Rv)}', {conclusao.Caixa}, " +
                             $" {Convert.ToInt16(conclusao.CupomDigital)});";

            DBHelper.ExecutaInstrucaoSQL(comando);

            return true;
        }

        public bool ProcessarVouchers(ConclusaoVendaDto conclusao, string id, int loja)
        {
            CriarTabelaVouchers();

            // With no vouchers used, one row is written only when a voucher was applied to the
            // purchase, with NULL promotion and voucher; with neither, nothing is written.
            if (conclusao.VouchersUtilizados == null || !conclusao.VouchersUtilizados.Any())
            {
                if (!string.IsNullOrEmpty(conclusao.VoucherAplicadoCompra))
                {
                    var comandoSemDescontos = "REPLACE INTO `vouchers_idever` (`id`, `loja`, `data`, `rv`, `caixa`, `code_promocao`, `voucher`, `voucher_aplicado`) " +
                                              $"VALUES ('{Escapar(id)}', '{loja}', '{conclusao.Data:yyyy-MM-dd}', '{Escapar(conclusao.Rv)}', {conclusao.Caixa}, " +
                                              $" NULL, NULL, '{Escapar(conclusao.VoucherAplicadoCompra)}');";
                    DBHelper.ExecutaInstrucaoSQL(comandoSemDescontos);
                }
            }
            else
            {
                // One row per voucher used, each repeating the voucher applied to the purchase;
                // the unique index is (id, loja, voucher).
                conclusao.VouchersUtilizados?.ForEach(d =>
                {
                    // A null VoucherAplicadoCompra becomes an empty string, matching the column
                    // default.
                    var comando = "REPLACE INTO `vouchers_idever` (`id`, `loja`, `data`, `rv`, `caixa`, `code_promocao`, `voucher`, `voucher_aplicado`) " +
                                  $"VALUES ('{Escapar(id)}', '{loja}', '{conclusao.Data:yyyy-MM-dd}', '{Escapar(conclusao.Rv)}', {conclusao.Caixa}, " +
                                  $" '{d.IdPromocao}', '{Escapar(d.Voucher)}', '{Escapar(conclusao.VoucherAplicadoCompra)}');";

                    DBHelper.ExecutaInstrucaoSQL(comando);
                });
            }

            return true;
        }

        public bool ProcessarDescontos(ConclusaoVendaDto conclusao, string id, int loja)
        {
            CriarTabelaDescontos();

            // A null Descontos list writes nothing, and the method returns true either way.
            conclusao.Descontos?.ForEach(d =>
            {
                // Valor uses two decimals and InvariantCulture so the SQL decimal always has a
                // dot; a second discount of the same tipo for the transaction replaces the first
                // through the (id, loja, tipo) index.
                var comando = "REPLACE INTO `descontos_idever` (`id`, `loja`, `data`, `rv`, `caixa`, `tipo`, `valor`) " +
                              $"VALUES ('{Escapar(id)}', '{loja}', '{conclusao.Data:yyyy-MM-dd}', '{Escapar(conclusao.Rv)}', {conclusao.Caixa}, " +
                              $" '{Escapar(d.Tipo)}', {d.Valor.ToString("0.00", CultureInfo.InvariantCulture)});";

                DBHelper.ExecutaInstrucaoSQL(comando);
            });

            return true;
        }

        private static string Escapar(string valor)
        {
            // Escapes for a MySQL string literal; a null value comes out as an empty string once
            // interpolated.
            return valor == null ? null : MySqlHelper.EscapeString(valor);
        }

        private void CriarTabelaVouchers()
        {
            // Skips the statement once this instance has created the table.
            if (_tabelaVouchersCriada)
                return;

            DBHelper.ExecutaInstrucaoSQL(
                "CREATE TABLE IF NOT EXISTS `vouchers_idever` (" +
                "`id` VARCHAR(36) NOT NULL," +
                "`loja` INT(11) NOT NULL," +
                "`data` DATETIME NOT NULL," +
                "`rv` VARCHAR(14) NOT NULL," +
                "`caixa` INT(11) NOT NULL," +
                "`code_promocao` INT(11) DEFAULT NULL," +
                "`voucher` VARCHAR(14) DEFAULT NULL, " +
                "`voucher_aplicado` VARCHAR(14) NOT NULL DEFAULT '', " +
                "UNIQUE INDEX `unique` (`id`, `loja`, `voucher`)," +
                "INDEX `id` (`id`)," +
                "INDEX `loja` (`loja`));");

            _tabelaVouchersCriada = true;
        }

        private void CriarTabelaDescontos()
        {
            if (_tabelaDescontosCriada)
                return;

            DBHelper.ExecutaInstrucaoSQL(
                "CREATE TABLE IF NOT EXISTS `descontos_idever` (" +
                "`id` VARCHAR(36) NOT NULL," +
                "`loja` INT(11) NOT NULL," +
                "`data` DATETIME NOT NULL," +
                "`rv` VARCHAR(14) NOT NULL," +
                "`caixa` INT(11) NOT NULL," +
                "`tipo` VARCHAR(50) NOT NULL," +
                "`valor` DECIMAL(16,2) NOT NULL, " +
                "UNIQUE INDEX `unique` (`id`, `loja`, `tipo`)," +
                "INDEX `id` (`id`)," +
                "INDEX `loja` (`loja`));");

            _tabelaDescontosCriada = true;
        }

        private void CriarTabelaCupomDigital()
        {
            if (_tabelaCupomDigitalCriada)
                return;

            DBHelper.ExecutaInstrucaoSQL(
                "CREATE TABLE IF NOT EXISTS `cupomdigital_idever` (" +
                    "`id` VARCHAR(36) NOT NULL," +
                    "`loja` INT(11) NOT NULL," +
                    "`data` DATETIME NOT NULL," +
                    "`rv` VARCHAR(14) NOT NULL," +
                    "`caixa` INT(11) NOT NULL," +
                    "`cupom_digital` SMALLINT(1) NOT NULL," +
                "UNIQUE INDEX `unique` (`id`, `loja`)," +
                "INDEX `id` (`id`)," +
                "INDEX `loja` (`loja`));");

            _tabelaCupomDigitalCriada = true;
        }
    }
}
