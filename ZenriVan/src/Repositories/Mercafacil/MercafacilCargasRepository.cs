/*
 * Keeps the MercaFacil export bookkeeping in the database. It covers per-branch control tables
 * recording the last export of operators, products, coupons and cancellations, dynamic "sent"
 * queues for coupons and cancellations, a pending-cancellations table, and a table of time windows
 * for retroactive coupon exports. Building an instance runs schema work first: three control
 * tables are created through ControleRepository and the retroactive table through its own DDL.
 * After that, the public methods read or write these tables by branch. Text values are escaped
 * with MySqlHelper before going into the SQL strings.
 */
using System;
using System.Collections.Generic;
using ZenriVan.Enums;
using ZenriVan.Enums.Mercafacil;
using ZenriVan.Interfaces;
using ZenriVan.Models;
using ZenriVan.Models.Mercafacil;
using ZenriVan.Services;
using EvneNex.DB;
using System.Linq;
using ZenriVan.Services.Mercafacil;
using MySql.Data.MySqlClient;

namespace ZenriVan.Repositories.Mercafacil
{
    internal class MercafacilCargasRepository
    {
        /// <summary>
        /// Control table names are handed to ControleRepository, which creates, updates and reads
        /// them. The retroactive table's name also appears as a literal in the DDL and in the
        /// select and insert queries below, so a rename must change those too.
        /// </summary>
        private const string TABELA_CONTROLE_OPERADORES = "mercafacil_controle_operadores";
        private const string TABELA_CONTROLE_PRODUTOS = "mercafacil_controle_produtos";
        private const string TABELA_CONTROLE_CUPONS = "mercafacil_controle_cupons";
        private const string TABELA_CONTROLE_CUPONS_CANCELAMENTO = "mercafacil_controle_cupons_cancelamento";
        private const string TABELA_CONTROLE_CUPONS_RETROATIVO = "mercafacil_controle_cupons_retroativo";
        private readonly CuponsCanceladosService _cuponsCanceladosService;
        private readonly NomesTabelaService _tabelaService = new NomesTabelaService();
        private readonly ControleRepository _controleRepository = new ControleRepository();

        /// <summary>
        /// Every new instance runs the control-table creation and the retroactive CREATE TABLE IF
        /// NOT EXISTS against the database, so construction needs a reachable database.
        /// </summary>
        public MercafacilCargasRepository()
        {
            _controleRepository.CriarControle(TABELA_CONTROLE_OPERADORES);
            _controleRepository.CriarControle(TABELA_CONTROLE_PRODUTOS);
            _controleRepository.CriarControle(TABELA_CONTROLE_CUPONS);


            // The cancellations service gets its own queue and cancelled-coupon repositories. It
            // is used here only for GerarEstruturaCancelamentosPendentes.
            _cuponsCanceladosService = new CuponsCanceladosService(
                new CuponsCanceladosRepository(
                    new FilaRepository<FilaCancelamento>()),
                    new IntegracaoRepository(null));

            CriarTabelaControleCuponsRetroativo();
        }

        private void CriarTabelaControleCuponsRetroativo()
        {
            DBHelper.ExecutaInstrucaoSQL(@"CREATE TABLE IF NOT EXISTS `mercafacil_controle_cupons_retroativo` 
                    (`id` INT(11) NOT NULL AUTO_INCREMENT,
                    `filial` INT(11) NOT NULL,
                    `data_inicio` DATETIME NULL DEFAULT NULL,
                    `data_fim` DATETIME NULL DEFAULT NULL,
                    `exportado` TINYINT(1) NOT NULL DEFAULT '0',
                    `json_envio` MEDIUMTEXT NULL DEFAULT NULL ,
                    `json_retorno` MEDIUMTEXT NULL DEFAULT NULL ,
                    PRIMARY KEY (`id`));");
        }

        /// <summary>
        /// Picks the control table for the export type and returns the last export date recorded
        /// for the branch. Any enum value not listed falls through to the ArgumentException.
        /// </summary>
        public DateTime? BuscarDataUltimaExportacao(TipoExportacao tipoExportacao, int filial)
        {
            switch (tipoExportacao)
            {
                case TipoExportacao.Produtos:
                    return BuscarDataUltimaExportacaoProdutos(filial);
                case TipoExportacao.Operadores:
                    return BuscarDataUltimaExportacaoOperadores(filial);
                case TipoExportacao.Cupons:
                    return BuscarDataUltimaExportacaoCupons(filial);
                case TipoExportacao.Cancelamentos:
                    return BuscarDataUltimaExportacaoCancelamentos(filial);
            }

            throw new ArgumentException("Tipo de exportãção inválido");
        }

        /// <summary>
        /// Each coupon gets a queue resolved from its own DataHora, so coupons from one batch may
        /// land in different queues. The same jsonEnvio and jsonResposta are stored with every
        /// coupon of the batch.
        /// </summary>
        public void InserirCuponsFilaEnviados(IEnumerable<Cupom> cupons, string jsonEnvio = null, string jsonResposta = null)
        {
            foreach (var cupom in cupons)
            {
                var repositorio = new FilaDinamicaRepository<BaseCupom>(cupom.DataHora);
                var idFila = repositorio.CriarFila(TipoFila.enviados, TipoIntegracao.MERCAFACIL, "cupons");

                repositorio.InserirItemFila(idFila, cupom, jsonEnvio, jsonResposta);
            }
        }

        /// <summary>
        /// Keeps only the coupons the sent queue for their DataHora does not already contain. The
        /// queue is resolved with the same CriarFila call that InserirCuponsFilaEnviados uses, so
        /// both look at the same queue. The input order is kept.
        /// </summary>
        public IEnumerable<Cupom> RemoverCuponsJaEnviadosDaLista(IEnumerable<Cupom> cupons)
        {
            var cuponsFiltrados = new List<Cupom>();

            foreach (var cupom in cupons)
            {
                var repositorio = new FilaDinamicaRepository<BaseCupom>(cupom.DataHora);
                var nomeFila = repositorio.CriarFila(TipoFila.enviados, TipoIntegracao.MERCAFACIL, "cupons");
                var itemJaExiste = repositorio.ContemItem(nomeFila, cupom);

                if (!itemJaExiste)
                    cuponsFiltrados.Add(cupom);
            }

            return cuponsFiltrados;
        }

        /// <summary>
        /// Only the coupon key and branch go into the pending table. The JSON columns are filled
        /// only by InserirCanceladoFilaPendentesComErro.
        /// </summary>
        public void InserirCanceladoFilaPendentes(Cancelamento cancelamento, int filial)
        {
            DBHelper.ExecutaInstrucaoSQL(QueryInserirCancelamentosFila(
                _tabelaService.TabelaMercafacilCancelamentosPendentes(),
                cancelamento.Coupon,
                filial));
        }

        public void InserirCanceladoFilaEnviados(Cancelamento cancelamento, int filial)
        {
            // The sent queue is the month's dynamic queue that MercaFacilCargasCancelamentosService
            // writes a sent cancellation to.
            var repositorio = new FilaDinamicaRepository<Cancelamento>(cancelamento.DataHora);
            repositorio.InserirItemFila(repositorio.CriarFila(TipoFila.enviados, TipoIntegracao.MERCAFACIL, "cancelamentos"), cancelamento, "", "");
        }

        /// <summary>
        /// Writes the pending row with the request and response JSON, so a failed cancellation
        /// stays pending along with what was sent and received.
        /// </summary>
        public void InserirCanceladoFilaPendentesComErro(Cancelamento cancelamento, int filial, string jsonEnvio, string jsonResposta)
        {
            DBHelper.ExecutaInstrucaoSQL(QueryInserirCancelamentosPendentesComErro(cancelamento.Coupon, filial, jsonEnvio, jsonResposta));
        }


        /// <summary>
        /// REPLACE INTO deletes and reinserts any row that collides on a unique key of the pending
        /// table, and otherwise inserts a new row. A null JSON value is interpolated as empty text,
        /// which stores ''.
        /// </summary>
        private string QueryInserirCancelamentosPendentesComErro(string coupon, int loja, string jsonEnvio, string jsonResposta)
        {
            return $"replace into {_tabelaService.TabelaMercafacilCancelamentosPendentes()} (loja, coupon, json_envio, json_resposta) values ({loja},'{Escapar(coupon)}','{Escapar(jsonEnvio)}','{Escapar(jsonResposta)}')";
        }

        /// <summary>
        /// Each pair of overloads writes to one control table; the second overload of each pair
        /// only packs its arguments with Controle.Construir first.
        /// </summary>
        public void AtualizarControleOperadores(Controle dadosControle) => _controleRepository.AtualizaControle(TABELA_CONTROLE_OPERADORES, dadosControle);
        public void AtualizarControleOperadores(int filial, DateTime data, bool possuiErro, string jsonEnvio = "", string jsonResposta = "") => 
            AtualizarControleOperadores(Controle.Construir(filial, data, possuiErro, jsonEnvio, jsonResposta));

        public void AtualizarControleProdutos(Controle dadosControle) => _controleRepository.AtualizaControle(TABELA_CONTROLE_PRODUTOS, dadosControle);
        public void AtualizarControleProdutos(int filial, DateTime data, bool possuiErro, string jsonEnvio = "", string jsonResposta = "") => 
            AtualizarControleProdutos(Controle.Construir(filial, data, possuiErro, jsonEnvio, jsonResposta));

        public void AtualizarControleCupons(Controle dadosControle) => _controleRepository.AtualizaControle(TABELA_CONTROLE_CUPONS, dadosControle);
        public void AtualizarControleCupons(int filial, DateTime data, bool possuiErro, string jsonEnvio = "", string jsonResposta = "") => 
            AtualizarControleCupons(Controle.Construir(filial, data, possuiErro, jsonEnvio, jsonResposta));

        public void AtualizarControleCancelamentos(Controle dadosControle) => _controleRepository.AtualizaControle(TABELA_CONTROLE_CUPONS_CANCELAMENTO, dadosControle);
        public void AtualizarControleCancelamentos(int filial, DateTime data, bool possuiErro, string jsonEnvio = "", string jsonResposta = "") => 
            AtualizarControleCancelamentos(Controle.Construir(filial, data, possuiErro, jsonEnvio, jsonResposta));

        /// <summary>
        /// Deletes by branch and coupon key, the same pair that the pending inserts write.
        /// </summary>
        public void RemoverCanceladoFilaPendentes(string coupon, int loja)
        {
            DBHelper.ExecutaInstrucaoSQL($"delete from {_tabelaService.TabelaMercafacilCancelamentosPendentes()} where loja = {loja} and coupon = '{Escapar(coupon)}'");
        }

        /// <summary>
        /// Each of these reads the last export date of one control table for the branch and returns
        /// it as a nullable DateTime.
        /// </summary>
        private DateTime? BuscarDataUltimaExportacaoOperadores(int filial) => _controleRepository.BuscarDataUlitimaExportacaoControle(TABELA_CONTROLE_OPERADORES, filial);

        private DateTime? BuscarDataUltimaExportacaoProdutos(int filial) => _controleRepository.BuscarDataUlitimaExportacaoControle(TABELA_CONTROLE_PRODUTOS, filial);

        private DateTime? BuscarDataUltimaExportacaoCupons(int filial) => _controleRepository.BuscarDataUlitimaExportacaoControle(TABELA_CONTROLE_CUPONS, filial);

        private DateTime? BuscarDataUltimaExportacaoCancelamentos(int filial) => _controleRepository.BuscarDataUlitimaExportacaoControle(TABELA_CONTROLE_CUPONS_CANCELAMENTO, filial);

        private string QueryInserirCancelamentosFila(string nomeFila, string coupon, int loja)
        {
            return $"replace into {nomeFila} (loja, coupon) values ({loja},'{Escapar(coupon)}')";
        }

        internal void GerarEstruturaCancelamentosPendentes()
        {
            _cuponsCanceladosService.CarregarEstrutura<IntegracaoTokenCredentials>();
        }

        /// <summary>
        /// Returns null rather than an empty list when the branch has no windows. Rows come ordered
        /// by data_inicio, so windows are visited in time order.
        /// </summary>
        internal  List<ControleCuponsRetroativo> BuscarControleCuponsRetroativo(int filial)
        {
            List<ControleCuponsRetroativo> lista = null;

            using (var conexao = DBHelper.ConexaoBD())
            {
                using (var dataReader = DBHelper.RecuperaReader("select filial, data_inicio, data_fim, exportado from mercafacil_controle_cupons_retroativo " +
                    "where filial = " + filial + " order by data_inicio", conexao))
                {
                    if (DBHelper.HasRow(dataReader))
                    {
                        lista = new List<ControleCuponsRetroativo>();
                        while (dataReader.Read())
                        {
                            var controle = new ControleCuponsRetroativo();
                            controle.Filial = (int)dataReader["filial"];
                            controle.DataInicio = (DateTime)dataReader["data_inicio"];
                            controle.DataFim = (DateTime)dataReader["data_fim"];
                            // exportado is a TINYINT column, so it is converted rather than cast
                            // directly.
                            controle.Exportado = Convert.ToInt16(dataReader["exportado"]);

                            lista.Add(controle);
                        }
                    }
                }
            }

            return lista;
        }

        /// <summary>
        /// Splits [dataInicio, dataFim] into consecutive windows of diasDivisao days and inserts
        /// each window as unexported. For example, with a start at day 1 00:00, an end at day 10
        /// 00:00 and 4 days, the windows are day 1 00:00 to day 5 00:00, then day 5 00:00:01 to day
        /// 9 00:00:01, then day 9 00:00:02 clamped to day 10 00:00, which gives three rows.
        /// </summary>
        internal void InserirDadosControleCuponsRetroativo(int filial, DateTime dataInicio, DateTime dataFim, int diasDivisao)
        {
            var dataInicioIteracao = dataInicio;
            var dataFimIteracao = dataInicio.AddDays(diasDivisao);

            while(true)
            {
                // The last window is cut at dataFim, so no window passes the requested end.
                if (dataFimIteracao >= dataFim)
                {
                    dataFimIteracao = dataFim;
                }

                var controle = new ControleCuponsRetroativo();
                controle.Filial = filial;
                controle.DataInicio = dataInicioIteracao;
                controle.DataFim = dataFimIteracao;
                controle.Exportado = 0;

                InserirControleCuponsRetroativo(controle);

                // The loop ends only once a window has been clamped to dataFim exactly.
                if (dataFim == dataFimIteracao)
                {
                    break;
                }

                // The next window starts one second after the previous end, so adjacent windows
                // share no boundary instant at second precision.
                dataInicioIteracao = dataFimIteracao.AddSeconds(1);
                dataFimIteracao = dataInicioIteracao.AddDays(diasDivisao);
            }
        }

        private void InserirControleCuponsRetroativo(ControleCuponsRetroativo controle)
        {
            DBHelper.ExecutaInstrucaoSQL(
                  $"insert into mercafacil_controle_cupons_retroativo (filial, data_inicio, data_fim, exportado)" +
                  $" values({controle.Filial},'{controle.DataInicio:yyyy-MM-dd HH:mm:ss}', '{controle.DataFim:yyyy-MM-dd HH:mm:ss}', {Convert.ToInt16(controle.Exportado)})");
        }

        /// <summary>
        /// Sets the export flag of one window and, only when they are non-empty, its JSON columns.
        /// Empty or null JSON leaves the stored JSON unchanged.
        /// </summary>
        internal void AtualizarControleCuponsRetroativo(int filial, DateTime dataInicio, DateTime dataFim, short exportado, string jsonEnvio = "", string jsonRetorno = "")
        {
            string query = $"update {TABELA_CONTROLE_CUPONS_RETROATIVO} SET exportado = {exportado} ";

            if (!string.IsNullOrEmpty(jsonEnvio))
            {
                query += $", json_envio = '{Escapar(jsonEnvio)}' ";
            }

            if (!string.IsNullOrEmpty(jsonRetorno))
            {
                // The response has its single and double quotes stripped before escaping, so
                // json_retorno holds the text without quote characters.
                query += $", json_retorno = '{Escapar(jsonRetorno.Replace("'", "").Replace("\"", ""))}' ";
            }

            // The window is found by branch plus its start and end bounds; there is no id in the
            // condition.
            query += $"where filial = {filial} and data_inicio = '{dataInicio:yyyy-MM-dd HH:mm:ss}' and data_fim = '{dataFim:yyyy:MM:dd HH:mm:ss}' ";

            DBHelper.ExecutaInstrucaoSQL(query);
        }

        /// <summary>
        /// Null passes through as null, and string interpolation turns that into empty text inside
        /// the quotes.
        /// </summary>
        private static string Escapar(string valor) => valor == null ? null : MySqlHelper.EscapeString(valor);
    }
}
