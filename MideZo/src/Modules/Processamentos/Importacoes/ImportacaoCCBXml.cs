/*
 * Polls configured folders for XML purchase files, with one folder per company, and turns each
 * file into a purchase order. Processar drives the loop: RecuperaParametros supplies the validated
 * folder, buyer and payment-condition settings, RecuperarInformacoesArquivoXML fills _cabecalhoXml
 * and _produtosXml, and GerarPedidoCompra builds the order from those fields. AtualizaLog writes
 * the importacaoccb row twice per file, first when the row is created and then with the outcome.
 * That outcome decides whether the file moves to Processados or JaProcessados. The first failing
 * file stops the run, so later files wait for the next execution.
 */
using MideZo.Core.Modules.Processamentos;
using System;
using MideZo.Core.Model;
using MideZo.Interfaces.Pedidos;
using MideZo.Controller.Pedidos;
using LinearMonitorCommons.Model;
using EvneNex.Interface;
using System.Runtime.Caching;
using System.Collections.Generic;
using EvneNex;
using System.IO;
using MideZo.Model.Importacoes;
using MideZo.Models.Geral;
using System.Xml.Linq;
using System.Data;
using EvneNex.Data;
using static EvneNex.Data.Map;
using MideZo.Models.Comercial;
using System.Linq;
using System.Text;

namespace MideZo.Modules.Processamentos.Importacoes
{
    public sealed class ImportacaoCCBXml : BaseProcessamento
    {
        #region Variaveis

        //Classes
        private readonly IPedidoCompraController _pedidoCompraController;
        private readonly IDBHelperController _helperController;
        private readonly IMapController _mapController;
        private readonly IDalController _dalController;
        private readonly IFiltrosController _filtroController;

        /// <summary>
        /// Header of the file being imported. Processar replaces it before each parse, and
        /// AtualizaLog and GerarPedidoCompra read its filial, supplier and payment text from it.
        /// </summary>
        private MImportacaoCCBXml _cabecalhoXml;
        /// <summary>
        /// Items of the current file. Each holds an internal product code, or 0 when its barcode
        /// has no active, usable product.
        /// </summary>
        private List<MImportacaoCCBXmlItens> _produtosXml;

        /// <summary>
        /// Static, so every instance in the process shares the validated parameter list until it
        /// expires after three hours.
        /// </summary>
        private static readonly MemoryCache cachParametros = new MemoryCache("cachParametros");
        /// <summary>
        /// Log row of the file in progress. It is null between files, and Processar's catch uses
        /// that to tell whether a row still has to be created.
        /// </summary>
        private MImportacaoCCB _logImportacao;

        #endregion

        public ImportacaoCCBXml()
        {
            _pedidoCompraController = new PedidoCompraController();
            _helperController = ServiceInjector.RecuperaServico<IDBHelperController>();
            _mapController = ServiceInjector.RecuperaServico<IMapController>();
            _dalController = ServiceInjector.RecuperaServico<IDalController>();
            _filtroController = ServiceInjector.RecuperaServico<IFiltrosController>();
        }

        #region Overrides
        public override int Id()
        {
            return 116;
        }

        public override string Descricao()
        {
            return "Importação arquivo(s) xml CCB - Automático";
        }

        public override GrupoProcessamento Grupo()
        {
            return GrupoProcessamento.Integracoes;
        }

        public override void OnConfigure()
        {
            base.OnConfigure();

            Habilitado = true;
            Continuo = true;
            Periodicidade = Periodicidade.Segundos;
            Configuravel = true;
            Intervalo = 1800; // a cada 30 minutos
            IntervaloErro = 0;
            PrevisaoExecucao = DateTime.Now;
        }

        public override void Executar(Processamento processamento)
        {

            try
            {


                // RecuperaParametros throws its own collected messages when validation fails, so
                // this message covers only a null result.
                if(RecuperaParametros() == null)
                    throw new Exception("Parâmetro(s): PC_CAMINHO_XML_IMPORTACAO_CCB / PC_COMPRADOR_IMPORTACAO_CCB / PC_CONDICAO_PAGAMENTO_IMPORTACAO_CCB não configurado(s) ou com valores inválido(s), não é possível prosseguir.");

                // Processar either returns true or throws. A thrown error skips Atualiza and is
                // recorded as the failure instead.
                if (Processar())
                    processamento?.Atualiza();
            }
            catch (Exception ex)
            {
                processamento?.RegistraFalha(ex);
            }
        }

        #endregion

        #region Métodos

        /// <summary>
        /// Saves the current log row to importacaoccb. Passing a file path starts a new row with Id
        /// 0 and the filial read from _cabecalhoXml, so the header must exist first. Calling
        /// without a path saves the existing _logImportacao again, so that row must already be set.
        /// </summary>
        public void AtualizaLog(string arquivo = null)
        {
            if(!string.IsNullOrEmpty(arquivo))
            {
                _logImportacao = new MImportacaoCCB
                {
                    Id = 0,
                    LocalArquivo = arquivo,
                    DataHoraLog = DateTime.Now,
                    Erro = string.Empty,
                    FuncaoErro = string.Empty,
                    Filial = _cabecalhoXml.CodigoFilial
                };
            }

            _mapController.Clear();
            // Id is declared auto-increment, so a row sent with Id 0 gets its id from the
            // database.
            _mapController.Add("id", _logImportacao.Id, TipoDadoX.int_, TipoKeyX.isAutoIncrement);
            _mapController.Add("datahoralog", _logImportacao.DataHoraLog, TipoDadoX.string_);
            _mapController.Add("filial", _logImportacao.Filial, TipoDadoX.string_);
            _mapController.Add("localarquivo", _logImportacao.LocalArquivo, TipoDadoX.string_);
            _mapController.Add("erro", _logImportacao.Erro, TipoDadoX.string_);
            _mapController.Add("funcaoerro", _logImportacao.FuncaoErro, TipoDadoX.string_);

            var saida = _mapController.Salvar("importacaoccb");

            // After the first save the generated id is kept, so the second call for the same file
            // sends that id rather than 0.
            if (_logImportacao.Id == 0)
            {
                _logImportacao.Id = saida.LastId;
            }

        }

        /// <summary>
        /// Reads the header and items of one XML file into _cabecalhoXml and _produtosXml, then
        /// resolves each item's barcode to a product code. Any failure propagates to Processar.
        /// </summary>
        private void RecuperarInformacoesArquivoXML(string arquivo)
        {
            try
            {
                // XDocument.Load reads the file from disk. Malformed XML throws here, and the file
                // then ends up in NaoProcessados through Processar's catch.
                XDocument doc = XDocument.Load(arquivo);

                // Counts matched header tags, and the walk stops after five matches. A tag seen
                // twice counts twice, so a repeated tag can end the walk before a later tag is
                // read, and a later match overwrites an earlier one.
                int qtdInfo = 0;

                foreach (XElement element1 in doc.Root.Descendants())
                {
                    switch (element1.Name.ToString())
                    {
                        case "CNPJ":
                            string cnpj = element1.Value;

                            // The supplier code comes from cg2, matched on the CNPJ text. Quotes
                            // in that text are doubled before it is placed in the filter.
                            this._cabecalhoXml.CodigoFornecedor = Convert.ToInt32(_helperController.LerNome("cg2", $@"cg2_cgc = '{cnpj.Replace("'", "''")}'", "cg2_cod"));
                            qtdInfo++;
                            break;
                        case "IDEMPRESA":
                            string filial = element1.Value.Trim();

                            // A blank company tag becomes filial 0 instead of failing the
                            // conversion.
                            if (string.IsNullOrEmpty(filial))
                                filial = "0";

                            this._cabecalhoXml.CodigoFilial = Convert.ToInt32(filial);

                            qtdInfo++;
                            break;
                        case "cPed":
                            this._cabecalhoXml.NumeroPedido = element1.Value;
                            qtdInfo++;
                            break;
                        case "dEmit":
                            // Parsed by Convert.ToDateTime under the current culture.
                            this._cabecalhoXml.DataEmissao = Convert.ToDateTime(element1.Value);
                            qtdInfo++;
                            break;
                        case "cPagto":
                            this._cabecalhoXml.CondicaoPagamento = element1.Value;
                            qtdInfo++;
                            break;
                    }
                    if (qtdInfo >= 5)
                        break;
                }

                // Every prod element becomes one item. An item lacking cEAN, qPed, vUnit or xProd
                // throws on .Value of a null element, which fails the whole file. In quantities
                // and prices, points are turned into commas before Convert.ToDecimal reads them
                // with the current culture. For example, qPed 12.50 becomes "12,50", which gives
                // 12.5 where the comma is the decimal separator.
                this._produtosXml = doc.Root.Descendants("prod")
                    .Select(node => new MImportacaoCCBXmlItens
                    {
                        CodigoBarras = node.Element("cEAN").Value,
                        Quantidade = Convert.ToDecimal(node.Element("qPed").Value.Replace(".", ",")),
                        ValorUnitario = Convert.ToDecimal(node.Element("vUnit").Value.Replace(".", ",")),
                        Descricao = node.Element("xProd").Value,
                        CodigoProduto = 0
                    }).ToList();


                // The lookup uses the filial from the header, so IDEMPRESA must have been read
                // first. An unresolved barcode leaves CodigoProduto at 0, and GerarPedidoCompra
                // later drops that item.
                foreach (var produto in _produtosXml)
                {
                    produto.CodigoProduto = RecuperaProduto(_cabecalhoXml.CodigoFilial, produto.CodigoBarras);
                }


            }
            catch
            {
                // During Processar the log row is created only after this method runs, so here
                // _logImportacao is null and the exception is rethrown without naming the
                // function.
                if (_logImportacao != null)
                    _logImportacao.FuncaoErro = System.Reflection.MethodBase.GetCurrentMethod().Name;
                throw;
            }
        }

        /// <summary>
        /// Returns the es1 product code for a barcode in one company. It returns 0 when no row
        /// matches, or when the product is not active ("1"), is suspended or is seasonal.
        /// </summary>
        private long RecuperaProduto(int filial, string codigoBarras)
        {
            long codigoLinear = 0L;
            try
            {
                StringBuilder sbSql = new StringBuilder();
                sbSql.Append("select a.es1_cod,a.es1_ativo,a.es1_suspenso,a.es1_sazonal from es1 a ");
                sbSql.Append("inner join es1a b on a.es1_cod = b.es1_cod ");
                // Quotes in the barcode are doubled. The filial is an int, so it goes into the
                // filter unquoted.
                sbSql.Append($@"where a.es1_empresa = {filial} and b.es1_codbarra = '{codigoBarras?.Replace("'", "''")}'");

                _filtroController.SelectQuery(sbSql.ToString());

                MProdutoES1 es1 = _dalController.RecuperaObjeto<MProdutoES1>(_filtroController);

                if (es1 == null)
                    return 0;

                if (es1.Es1_Ativo == "1" && !es1.Es1_Suspenso && !es1.Es1_Sazonal)
                    codigoLinear = es1.Es1_Cod;

            }
            catch
            {
                if (_logImportacao != null)
                    _logImportacao.FuncaoErro = System.Reflection.MethodBase.GetCurrentMethod().Name;
                throw;
            }

            return codigoLinear;
        }

        /// <summary>
        /// Builds and caches the list of validated parameters: one payment-condition entry, plus a
        /// path entry and a buyer entry for each company. Validation messages are collected, and if
        /// any exist the method throws and caches nothing, so the next call validates again.
        /// </summary>
        private List<MParametro> RecuperaParametros()
        {
            List<MParametro> listaParametros = new List<MParametro>();


            if (cachParametros.Contains("cachParametros"))
            {
                // A cached list is returned as it is, without checking folders or buyers again
                // until it expires.
                listaParametros = (List<MParametro>)cachParametros.Get("cachParametros");
            }
            else
            {

                try
                {

                    StringBuilder sbErroParametro = new StringBuilder();

                    // A missing parameter yields -1, and 0 is reported as unconfigured. Any value
                    // must also match an active row in fn4.
                    int condicao = _helperController.RecuperaParametro<int>("PC_CONDICAO_PAGAMENTO_IMPORTACAO_CCB", -1);

                    if (condicao == 0)
                        sbErroParametro.Append("Parâmetro PC_CONDICAO_PAGAMENTO_IMPORTACAO_CCB não configurado.\n");

                    if (_helperController.RecuperaQuantidadeRegistroTabela("fn4",
                        $@"fn4_cod = {condicao} and fn4_ativo = 1") == 0)
                        sbErroParametro.Append(
                            "A condição de pagamento apontado no parâmetro: PC_CONDICAO_PAGAMENTO_IMPORTACAO_CCB está inválida ou inexistente.\n");

                    // The condition entry is added only if its own checks passed. At this point
                    // the builder holds only condition messages.
                    if (string.IsNullOrEmpty(sbErroParametro.ToString()))
                    {
                        listaParametros.Add(new MParametro()
                        {
                            Empresa = -1,
                            Pr_Chave = "PC_CONDICAO_PAGAMENTO_IMPORTACAO_CCB",
                            Pr_Valor = condicao.ToString()
                        });
                    }

                    // Only companies whose path is neither blank nor '0' are visited, which is how
                    // a company is left out.
                    StringBuilder sbSql = new StringBuilder("pr_chave = 'PC_CAMINHO_XML_IMPORTACAO_CCB' " +
                                                            "and pr_valor <> '' and pr_valor <> '0' ");

                    // .Result blocks until the async query finishes.
                    var caminhoPorEmpresa = _dalController.RecuperaListaAsync<MParametro>("parametro", sbSql.ToString()).Result;


                    // Holds the first existing folder found in ascending company order, and is
                    // never replaced afterwards.
                    string caminhoUltima = string.Empty;

                    // Companies are visited in ascending order, which decides which valid folder
                    // is borrowed below.
                    foreach (var empresa in caminhoPorEmpresa.OrderBy(o => o.Empresa))
                    {
                        // This query is restricted to empresa, so each pass reads only the path
                        // and buyer rows of that company.
                        sbSql = new StringBuilder($"empresa = {empresa.Empresa} and pr_chave in('PC_CAMINHO_XML_IMPORTACAO_CCB'," +
                             "'PC_COMPRADOR_IMPORTACAO_CCB') order by empresa");


                        var Parametros = _dalController.RecuperaListaAsync<MParametro>("parametro", sbSql.ToString()).Result;

                        foreach (var parametro in Parametros)
                        {
                            if (string.Equals(parametro.Pr_Chave, "PC_CAMINHO_XML_IMPORTACAO_CCB",
                                StringComparison.OrdinalIgnoreCase))
                            {
                                // A company whose folder does not exist borrows the first valid
                                // folder. For example, if company 1 has an existing folder and
                                // company 2 a missing one, company 2 is given company 1's folder.
                                // If no earlier company had a valid folder, an error is recorded
                                // instead.
                                if (!Directory.Exists(parametro.Pr_Valor))
                                {
                                    if (!string.IsNullOrEmpty(caminhoUltima))
                                    {
                                        parametro.Pr_Valor = caminhoUltima;
                                        listaParametros.Add(parametro);
                                    }
                                    else
                                        sbErroParametro.Append(
                                            $@"Diretório informado no parâmetro: PC_CAMINHO_XML_IMPORTACAO_CCB não existe ou inválido na empresa: {empresa.Empresa}" + "\n");

                                }
                                else
                                {
                                    listaParametros.Add(parametro);

                                    if (string.IsNullOrEmpty(caminhoUltima))
                                        caminhoUltima = parametro.Pr_Valor;
                                }
                            }
                            else
                            {
                                // An empty buyer becomes "0" so the conversion succeeds. A
                                // non-numeric value throws from Convert.ToInt32.
                                if (string.IsNullOrEmpty(parametro.Pr_Valor))
                                    parametro.Pr_Valor = "0";


                                // The buyer is accepted only if cg9 has a row with that code and
                                // cg9_ativo = 0.
                                if (_helperController.RecuperaQuantidadeRegistroTabela("cg9",
                                        $@"cg9_cod = {Convert.ToInt32(parametro.Pr_Valor)} and cg9_ativo = 0") == 0)
                                    sbErroParametro.Append(
                                        $"Comprador informado no parâmetro: PC_COMPRADOR_IMPORTACAO_CCB não existe ou inválido na empresa: {empresa.Empresa}\n");
                                else
                                {
                                    listaParametros.Add(parametro);
                                }
                            }
                        }
                    }

                    // All collected problems are reported together in one exception, which ends
                    // with a hint on how to skip a company.
                    if (!string.IsNullOrEmpty(sbErroParametro.ToString()))
                    {
                        sbErroParametro.Append("Para não exportar uma empresa/filial deixar o parâmetro: PC_CAMINHO_XML_IMPORTACAO_CCB em branco.");
                        throw new Exception(sbErroParametro.ToString());
                    }

                    // Cached for three hours from now, under the same key it is read from.
                    cachParametros.Set("cachParametros", listaParametros,
                        DateTimeOffset.Now.AddHours(3));

                }
                catch
                {
                    throw;
                }

            }

            return listaParametros;
        }

        /// <summary>
        /// Builds and saves one purchase order from _cabecalhoXml and _produtosXml. Call it only
        /// after parsing and after AtualizaLog has created _logImportacao, because the catch writes
        /// the function name into that row.
        /// </summary>
        private void GerarPedidoCompra()
        {

            try
            {
                List<MPedidoCompraItens> listaPedidoItens = null;
                
                // Item numbers count only the kept products. For example, product codes 10, 0 and
                // 25 give items 1 and 2.
                int item = 1;
                foreach (var produtoXml in this._produtosXml)
                {

                    if(produtoXml.CodigoProduto != 0)
                    {
                        if (listaPedidoItens == null)
                            listaPedidoItens = new List<MPedidoCompraItens>();

                        MPedidoCompraItens pedidoItens = new MPedidoCompraItens
                        {
                            Cm11_Quant = produtoXml.Quantidade,
                            Cm11_PrCompra = produtoXml.ValorUnitario,
                            Es1_Cod = produtoXml.CodigoProduto,
                            Cm11_VlDesc1 = 0,
                            Cm11_Desconto = 0,
                            Cm11_Margem = 0,
                            Cm11_PrVarejo = 0,
                            Cm11_Item = item,
                            Cg2_Cod = _cabecalhoXml.CodigoFornecedor,
                            Cm11_Bonificado = false,
                            Cm11_UmCompra = "UN",
                            Cm11_Emb = 1
                        };

                        listaPedidoItens.Add(pedidoItens);

                        item++;
                    }
                }


                // The list stays null when every product was unresolved, so an order is never
                // saved without items.
                if (listaPedidoItens == null)
                    throw new Exception("Não existem itens no pedido de compra.");


                // The buyer comes from the cached entry for the file's filial. That filial must be
                // one of the configured companies, or FirstOrDefault yields null and reading
                // Pr_Valor throws.
                int compradorPadrao = Convert.ToInt32(RecuperaParametros().Where(p => p.Empresa == _cabecalhoXml.CodigoFilial
                                                                              && p.Pr_Chave == "PC_COMPRADOR_IMPORTACAO_CCB").FirstOrDefault().Pr_Valor);

                // The payment condition is looked up in fn4 by the cPagto text from the file.
                int condicaoPagamento = Convert.ToInt32(_helperController.LerNome("fn4", $@"fn4_cond = '{_cabecalhoXml.CondicaoPagamento?.Replace("'", "''")}'", "fn4_cod", "N"));

                // When the file's condition is not found (0), the validated default condition
                // parameter is used instead.
                if(condicaoPagamento == 0)
                    condicaoPagamento = Convert.ToInt32(RecuperaParametros().Where(p => p.Pr_Chave == "PC_CONDICAO_PAGAMENTO_IMPORTACAO_CCB").FirstOrDefault().Pr_Valor);
                
                // Entry, billing and order dates are all set to the current time.
                MPedidoCompra pedidoCompra = new MPedidoCompra
                {
                    MItensPedidoCompra = listaPedidoItens,
                    Cm11_Num = 0,
                    Cm11_Empresa = _cabecalhoXml.CodigoFilial,
                    Cg9_Cod = compradorPadrao,
                    Fn4_Cod = condicaoPagamento,
                    Cg2_Cod = _cabecalhoXml.CodigoFornecedor,
                    Cm11_DtEntrega = DateTime.Now,
                    Cm11_DtFat = DateTime.Now,
                    Cm11_Data = DateTime.Now,
                    Cmd_Num = "Aberto",
                    Cm11_Obs = "MideZo - Geracao automatica por xml CCBX " + _cabecalhoXml.Observacao,
                    Cm11_Bonificacao = false,
                    Cm11_Controle = 1
                };

                _pedidoCompraController.Salvar(pedidoCompra);

            }
            catch
            {
                // Records which step failed. Processar's catch then stores the message and saves
                // the row again.
                _logImportacao.FuncaoErro = System.Reflection.MethodBase.GetCurrentMethod().Name;
                throw;
            }

        }


        /// <summary>
        /// Imports every XML file in each configured company folder. For each file, in order, it
        /// checks for a duplicate, ensures the subfolders exist, parses the file, creates the log
        /// row, generates the order when the file is new, saves the outcome and moves the file.
        /// </summary>
        public override bool Processar()
        {

            string caminhoProcessado = null;
            string caminhoNaoProcessado = null;
            string caminhoJaProcessado = null;

            string arquivoMover = null;
            // Cleared so the catch can tell whether the log row for the current file has been
            // created.
            _logImportacao = null;

            try
            {

                // Distinct company numbers that have a validated path, in ascending order.
                var configXml = RecuperaParametros().Where(p => p.Pr_Chave == "PC_CAMINHO_XML_IMPORTACAO_CCB").GroupBy(g => g.Empresa)
                       .Select(o => o.Key).OrderBy(o => o).ToList();

                foreach (var empresa in configXml)
                {
                    // Uses the first path entry of that company. Each call goes back to
                    // RecuperaParametros, which is normally served from the cache.
                    DirectoryInfo dir = new DirectoryInfo(RecuperaParametros().Where(p => p.Empresa == empresa && p.Pr_Chave == "PC_CAMINHO_XML_IMPORTACAO_CCB")
                        .FirstOrDefault().Pr_Valor);

                    // GetFiles lists only the top folder, so files already moved into the
                    // subfolders are not picked up again.
                    foreach (FileInfo file in dir.GetFiles("*.xml"))
                    {

                        // Duplicates are detected by file name alone. Any logged path whose file
                        // name is this name counts, including a failed attempt or another company's
                        // folder.
                        bool processado = _dalController.RecuperaListaAsync<MImportacaoCCB>("importacaoccb",
                          "localarquivo like '%" + file.Name.Replace('\\', '/').Replace("'", "''") + "'").Result
                          .Any(l => string.Equals(Path.GetFileName(l.LocalArquivo), file.Name, StringComparison.OrdinalIgnoreCase));

                        arquivoMover = file.FullName;
                        // The target subfolders sit inside the folder the file came from.
                        caminhoProcessado = file.DirectoryName + @"\Processados\";
                        caminhoNaoProcessado = file.DirectoryName + @"\NaoProcessados\";
                        caminhoJaProcessado = file.DirectoryName + @"\JaProcessados\";


                        if (!Directory.Exists(caminhoProcessado))
                            Directory.CreateDirectory(caminhoProcessado);

                        if (!Directory.Exists(caminhoNaoProcessado))
                            Directory.CreateDirectory(caminhoNaoProcessado);

                        if (!Directory.Exists(caminhoJaProcessado))
                            Directory.CreateDirectory(caminhoJaProcessado);


                        // A fresh header for each file, so values from the previous file never
                        // carry over.
                        _cabecalhoXml = new MImportacaoCCBXml();


                        // Parsing runs even for duplicates, so a duplicate that fails to parse
                        // goes to NaoProcessados through the catch.
                        RecuperarInformacoesArquivoXML(arquivoMover);


                        // Creates the log row, whose Erro starts empty.
                        AtualizaLog(arquivoMover);

                        // Only new files produce an order.
                        if (string.IsNullOrEmpty(_logImportacao.Erro) && !processado)
                            GerarPedidoCompra();


                        if (_logImportacao != null)
                        {
                            // Duplicates get "Arquivo já processado" as their outcome. Otherwise
                            // an empty Erro becomes "ok".
                            if (processado)
                                _logImportacao.Erro = "Arquivo já processado";


                            if (string.IsNullOrEmpty(_logImportacao.Erro))
                                _logImportacao.Erro = "ok";

                            // The second save stores the outcome on the row created above.
                            AtualizaLog();

                            if (processado)
                            {
                                // An older file with the same name in the target folder is deleted
                                // first, because File.Move does not overwrite.
                                if (File.Exists(caminhoJaProcessado + file.Name))
                                    File.Delete(caminhoJaProcessado + file.Name);

                                File.Move(arquivoMover, caminhoJaProcessado + file.Name);
                            }
                            else if (_logImportacao.Erro == "ok")
                            {

                                if (File.Exists(caminhoProcessado + file.Name))
                                    File.Delete(caminhoProcessado + file.Name);

                                File.Move(arquivoMover, caminhoProcessado + file.Name);
                            }
                            else
                            {

                                if (File.Exists(caminhoNaoProcessado + file.Name))
                                    File.Delete(caminhoNaoProcessado + file.Name);

                                File.Move(arquivoMover, caminhoNaoProcessado + file.Name);
                            }

                        }

                        // Reset so that an error after this file is not attributed to it.
                        _logImportacao = null;
                        arquivoMover = null;


                    }

                }

                return true;

            }
            catch (Exception ex)
            {
                // An error before AtualizaLog ran, for example during parsing, still gets a log
                // row for the file. Its filial is whatever the header held, which is partly filled
                // if parsing stopped midway.
                if (_logImportacao == null && arquivoMover != null)
                {
                    if (_cabecalhoXml == null)
                        _cabecalhoXml = new MImportacaoCCBXml();

                    AtualizaLog(arquivoMover);
                }

                if (_logImportacao != null)
                {
                    // The exception message becomes the row's outcome, and the file is moved to
                    // NaoProcessados.
                    _logImportacao.Erro = ex.Message;

                    AtualizaLog();

                    FileInfo fileInfo = new FileInfo(arquivoMover);

                    File.Move(arquivoMover, caminhoNaoProcessado + fileInfo.Name);
                }

                // Rethrown so Executar records the failure. Files not yet reached wait for the
                // next run.
                throw;
            }

        }
        #endregion


    }
}
