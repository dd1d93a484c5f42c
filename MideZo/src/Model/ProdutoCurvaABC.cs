using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using EvneNex.DB;

namespace MideZo.Model
{
    /// <summary>
    /// One instance is one product row of the curve; instances built with false are plain data
    /// holders that touch no table.
    /// </summary>
    public class ProdutoCurvaABC : BaseModel
    {
        #region Atributos
        public long CodigoProduto { get; set; }

        public int CodigoFamilia { get; set; }

        public int CodigoDepartamento { get; set; }

        public int CodigoSecao { get; set; }

        public decimal Quantidade { get; set; }

        public decimal Total { get; set; }

        /// <summary>
        /// Percentage of this product's Total within the summed Total of its family, department or
        /// section, as chosen by PROD_CLASS_ABC_FAMILIA_NIVEL.
        /// </summary>
        public decimal ParticipacaoNoGrupoMercadologico { get; set; }

        /// <summary>
        /// Margin percentage computed by the query from summed total and summed pmz, or 0 when that
        /// sum is null.
        /// </summary>
        public decimal Margem { get; set; }

        public decimal PrecoCusto { get; set; }

        public decimal PrecoCompra { get; set; }

        public long CodigoFornecedor { get; set; }

        public decimal PrecoMargemZero { get; set; }

        public long CodigoCliente { get; set; }

        public long CodigoVendedor { get; set; }

        public string TipoProduto { get; set; }

        public long CodigoComprador { get; set; }

        public long CodigoEmpresaProduto { get; set; }

        /// <summary>
        /// Percentage of the overall sum, taken from Total or from Margem depending on
        /// PROD_CLASS_ABC_TIPO.
        /// </summary>
        public decimal Participacao { get; set; }

        /// <summary>
        /// Participacao rescaled so that the products of one class add up to 100.
        /// </summary>
        public decimal ParticipacaoSubClasse { get; set; }

        /// <summary>
        /// 'A', 'B', 'C' or 'D', set by Classificar.
        /// </summary>
        public char Classificacao { get; set; }

        /// <summary>
        /// '1' to '4', set by ClassificarSubClasse and stored after the class letter.
        /// </summary>
        public char SubClasse { get; set; }

        public char ClassePorGrupoMercadologico { get; set; }

        public int PosicaoRanking { get; set; }

        public int PosicaoRankingPorGrupoMercadologico { get; set; }

        /// <summary>
        /// Running sum of Participacao in ranking order, up to and including this product.
        /// </summary>
        public decimal ValorAcumulado { get; set; }

        public decimal ValorAcumuladoSubClasse { get; set; }

        public decimal ValorAcumuladoPorGrupoMercadologico { get; set; }

        #endregion Atributos

        #region Construtor

        /// <summary>
        /// With true, takes a new scratch table name from DBHelper into NomeTabela and creates the
        /// table, using the engine set in Ini; with false it returns at once and NomeTabela is left
        /// as the base class set it.
        /// </summary>
        public ProdutoCurvaABC(bool criarTabela)
        {
            if (criarTabela == false)
            {
                return;
            }

            NomeTabela = DBHelper.RetornaNomeTabelaTemporaria();

            DBHelper.ExecutaInstrucaoSQL("create table if not exists " + NomeTabela + " (es1_cod int(6) NOT NULL default 0, es1_familia int(6),"
                + " es1_departamento int(6), es1_preco decimal(16,2), quant decimal(16,3), total decimal(16,3), " + " perc_item decimal(16,3),"
                + " perc_total decimal(16,3), es1_secao int(6) default 0,  margem decimal(16,3), " + " prcusto decimal(16,3) default 0,"
                + "  prcompra decimal(16,3) default 0,  cg2_cod int(6) NOT NULL default 0,  " + " pmz decimal(16,3) NOT NULL default 0,"
                + "  cg1_cod int(6) NOT NULL default 0,  cgv_cod int(6) NOT NULL default 0,  " + " es1_tipo char(2) NOT NULL default '',"
                + "cg9_cod int(10) NOT NULL default 0," + " es1_empresa smallint(3) not null default 1) engine = " + EvneNex.Repositorio.Ini.Engine, false);
        }

        #endregion Construtor

        #region Metodos Estaticos

        /// <summary>
        /// Creates a scratch table keyed by product code and company and copies into it the active
        /// es1 rows of one company. Returns the new table name. Errors are logged and rethrown.
        /// </summary>
        public static string CriarCopiaEs1(long codigoEmpresa)
        {
            try
            {
                var novaTemporaria = DBHelper.RetornaNomeTabelaTemporaria();

                using (var cnn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // The primary key on (es1_cod, es1_empresa) makes the insert below fail if es1
                    // holds the same pair twice.
                    DBHelper.ExecutaInstrucaoSQL("create table " + novaTemporaria
                        + " (es1_cod int(10) not null default 0, es1_empresa int(3) not null default 1, cg2_cod int(10) not null default 0, cg9_cod int(10) not null default 0,"
                        + " PRIMARY KEY (es1_cod, es1_empresa),"
                        + " INDEX idx_optmz_cover_3 (es1_cod, es1_empresa, cg2_cod))", cnn);

                    // The company code is formatted straight into the SQL text, so only the single
                    // company passed in is copied.
                    DBHelper.ExecutaInstrucaoSQL("insert into " + novaTemporaria + " select es1_cod, es1_empresa, cg2_cod, cg9_cod"
                        + " from es1" + string.Format(" where es1_ativo = 1 and es1_empresa = {0}", codigoEmpresa)
                        + " order by es1_cod, es1_empresa", cnn);
                }

                return novaTemporaria;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Copies both the structure and all rows of es1p into a new scratch table and returns its
        /// name; any error goes to the caller as is.
        /// </summary>
        public static string CriarCopiaEs1P()
        {
            try
            {
                var temporaria = DBHelper.RetornaNomeTabelaTemporaria();
                DBHelper.ExecutaInstrucaoSQL("create table " + temporaria + " like es1p");
                DBHelper.ExecutaInstrucaoSQL("insert into " + temporaria + " select * from es1p");

                return temporaria;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Needs an instance built with true whose scratch table has since been filled. Returns one
        /// object per product and company pair, with quantities, totals and prices summed over that
        /// pair's rows.
        /// </summary>
        public List<ProdutoCurvaABC> TodosTotalizados()
        {
            try
            {
                List<ProdutoCurvaABC> lista = new List<ProdutoCurvaABC>();

                string comando = "select  es1_cod, es1_familia, es1_departamento, sum(quant) as quant, sum(total) as total, ";
                // Margin is (sum(total) - sum(pmz)) / sum(total) * 100, so a total of 200 with pmz
                // 150 gives 25; coalesce turns a null result into 0.
                comando += "es1_secao, coalesce(((sum(total) - sum(pmz)) / sum(total) * 100), 0) as margem, sum(prcusto) as prcusto, ";
                // Ranking and class columns are fixed constants here (0, 'A', ' ', 0) and only
                // serve as starting values until the classification methods overwrite them.
                comando += "sum(prcompra) as prcompra, cg2_cod, sum(pmz) as pmz, cg1_cod, cgv_cod, es1_tipo,cg9_cod, es1_empresa, 0 as es1_ranking, 'A' as es1_classe, ' ' as es1_classgrupo, 0 as es1_rankinggrupo ";

                comando = comando + "from " + NomeTabela + " ";

                // Grouping by code and company is what gives one row per pair.
                comando += "group by es1_cod,es1_empresa";

                using (var cnn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var rd = DBHelper.RecuperaReader(comando, cnn))
                    {
                        while (rd.Read())
                        {
                            // Built with false so that no scratch table is created for each row
                            // read.
                            ProdutoCurvaABC prod = new ProdutoCurvaABC(false)
                            {
                                CodigoProduto = rd.GetInt32(rd.GetOrdinal("es1_cod")),
                                CodigoEmpresaProduto = rd.GetInt32(rd.GetOrdinal("es1_empresa")),
                                CodigoFamilia = rd.GetInt32(rd.GetOrdinal("es1_familia")),
                                CodigoDepartamento = rd.GetInt32(rd.GetOrdinal("es1_departamento")),
                                CodigoSecao = rd.GetInt32(rd.GetOrdinal("es1_secao")),
                                Quantidade = rd.GetDecimal(rd.GetOrdinal("quant")),
                                Total = rd.GetDecimal(rd.GetOrdinal("total")),
                                Margem = rd.GetDecimal(rd.GetOrdinal("margem")),
                                PrecoCusto = rd.GetDecimal(rd.GetOrdinal("prcusto")),
                                PrecoCompra = rd.GetDecimal(rd.GetOrdinal("prcompra")),
                                PrecoMargemZero = rd.GetDecimal(rd.GetOrdinal("pmz")),
                                CodigoFornecedor = rd.GetInt32(rd.GetOrdinal("cg2_cod")),
                                CodigoCliente = rd.GetInt32(rd.GetOrdinal("cg1_cod")),
                                CodigoComprador = rd.GetInt32(rd.GetOrdinal("cg9_cod")),
                                CodigoVendedor = rd.GetInt32(rd.GetOrdinal("cgv_cod")),
                                TipoProduto = rd.GetString(rd.GetOrdinal("es1_tipo")),
                                PosicaoRanking = rd.GetInt32(rd.GetOrdinal("es1_ranking")),
                                Classificacao = rd.GetChar(rd.GetOrdinal("es1_classe")),
                                ClassePorGrupoMercadologico = rd.GetChar(rd.GetOrdinal("es1_classgrupo")),
                                PosicaoRankingPorGrupoMercadologico = rd.GetInt32(rd.GetOrdinal("es1_rankinggrupo"))
                            };

                            prod.AlimentaValoresCorrentes(rd);

                            lista.Add(prod);
                        }
                    }
                }

                return lista;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Fills Participacao and ParticipacaoNoGrupoMercadologico for every product in the list.
        /// It must run before Classificar and ClassificarPorGrupoMercadologico, which sort on these
        /// values.
        /// </summary>
        public static void ProcessarParticipacao(List<ProdutoCurvaABC> produtos)
        {
            // Declared outside the loop, so when the scope parameter matches none of the cases it
            // stays 0 and every group share becomes 0.
            decimal totalGrupo = 0;

            var evaluatedScope = LinearMonitorCommons.Helper.RecuperarParametro<int>("PROD_CLASS_ABC_FAMILIA_NIVEL");
            var tipoClassificacao = LinearMonitorCommons.Helper.RecuperarParametro<int>("PROD_CLASS_ABC_TIPO");

            // Type 1 measures by sales total; any other value measures by margin. If the chosen
            // sum is zero, the decimal division below throws.
            decimal total = tipoClassificacao == 1 ? produtos.Sum(x => x.Total) : produtos.Sum(x => x.Margem);

            foreach (var produto in produtos)
            {
                if (tipoClassificacao == 1)
                {
                    // Example: totals of 600, 300 and 100 give shares of 60, 30 and 10.
                    produto.Participacao = produto.Total * 100 / total;
                }
                else
                {
                    produto.Participacao = produto.Margem * 100 / total;
                }

                // The group share is always based on Total, even when the overall share is based
                // on Margem. Each product rescans the whole list to sum its group.
                switch (evaluatedScope)
                {
                    case (int)LinearMonitorCommons.ABCScopo.Familia:
                        totalGrupo = produtos.Where(i => i.CodigoFamilia == produto.CodigoFamilia).Sum(x => x.Total);
                        break;
                    case (int)LinearMonitorCommons.ABCScopo.Departamento:
                        totalGrupo = produtos.Where(i => i.CodigoDepartamento == produto.CodigoDepartamento).Sum(x => x.Total);
                        break;
                    case (int)LinearMonitorCommons.ABCScopo.Secao:
                        totalGrupo = produtos.Where(i => i.CodigoSecao == produto.CodigoSecao).Sum(x => x.Total);
                        break;
                }

                // Guards the division when the group sums to zero.
                produto.ParticipacaoNoGrupoMercadologico = totalGrupo == 0 ? 0 : produto.Total * 100 / totalGrupo;
            }
        }

        /// <summary>
        /// Reloads the thresholds from PROD_CLASS_ABC, then walks products from the highest share
        /// down. It assigns a rank, a running total and a class letter.
        /// </summary>
        public static void Classificar(List<ProdutoCurvaABC> produtos)
        {
            int posicaoRanking = 0;
            decimal participacaoAcumulada = 0;

            Classe.AtualizaPercentualAbc("PROD_CLASS_ABC");

            // ToList takes a sorted snapshot, and products with equal shares keep their list
            // order.
            foreach (ProdutoCurvaABC item in produtos.OrderByDescending(i => i.Participacao).ToList())
            {
                participacaoAcumulada += item.Participacao;
                posicaoRanking++;

                item.PosicaoRanking = posicaoRanking;
                item.ValorAcumulado = participacaoAcumulada;

                // With thresholds 80/15/5 and shares 50, 30, 15, 5: running totals 50 gives A, 80
                // gives B, 95 gives B, and 100 gives C. Any single product above A is always A.
                if (participacaoAcumulada < Classe.A || item.Participacao > Classe.A)
                {
                    item.Classificacao = 'A';
                }
                else if ((participacaoAcumulada >= Classe.A && participacaoAcumulada <= (Classe.A + Classe.B)) || (item.Participacao > Classe.C && item.Participacao < Classe.A))
                {
                    item.Classificacao = 'B';
                }
                else if ((participacaoAcumulada >= (Classe.A + Classe.B) && participacaoAcumulada <= (Classe.A + Classe.B + Classe.C)) || (item.Participacao > Classe.D && item.Participacao < Classe.B))
                {
                    item.Classificacao = 'C';
                }
                else
                {
                    // D is given only when a fourth threshold was configured; otherwise a product
                    // that fits no rule falls back to A.
                    if (Classe.D > 0)
                    {
                        if (participacaoAcumulada > (Classe.A + Classe.B + Classe.C) || item.Participacao < Classe.D)
                        {
                            item.Classificacao = 'D';
                            continue;
                        }
                    }

                    item.Classificacao = 'A';
                }
            }
        }

        /// <summary>
        /// Does not reload Classe, so it uses the thresholds left by the last call that loaded
        /// them. Run it after Classificar so the class letters exist.
        /// </summary>
        public static void ClassificarSubClasse(List<ProdutoCurvaABC> produtos)
        {
            var totalClasseA = produtos.Where(c => c.Classificacao == 'A').Sum(c => c.Participacao);
            // Rescales each A product against the A total. For example, A shares 40 and 10 become
            // 80 and 20. A class whose shares add to zero while it has members makes this division
            // throw.
            produtos.Where(x => x.Classificacao == 'A').ToList().ForEach(x => x.ParticipacaoSubClasse = x.Participacao * 100 / totalClasseA);

            var totalClasseB = produtos.Where(c => c.Classificacao == 'B').Sum(c => c.Participacao);
            produtos.Where(x => x.Classificacao == 'B').ToList().ForEach(x => x.ParticipacaoSubClasse = x.Participacao * 100 / totalClasseB);

            var totalClasseC = produtos.Where(c => c.Classificacao == 'C').Sum(c => c.Participacao);
            produtos.Where(x => x.Classificacao == 'C').ToList().ForEach(x => x.ParticipacaoSubClasse = x.Participacao * 100 / totalClasseC);

            // D products exist only when Classe.D is positive, so that class is rescaled only
            // then.
            if (Classe.D > 0)
            {
                var totalClasseD = produtos.Where(c => c.Classificacao == 'D').Sum(c => c.Participacao);
                produtos.Where(x => x.Classificacao == 'D').ToList().ForEach(x => x.ParticipacaoSubClasse = x.Participacao * 100 / totalClasseD);
            }

            var classes = new List<char>() { 'A', 'B', 'C', 'D' };

            foreach (var classe in classes)
            {
                decimal participacaoAcumulada = 0;

                // Each class is ranked on its own. The running total restarts at 0 for every
                // class, and the same threshold rules as Classificar map the result onto '1' to
                // '4'.
                foreach (ProdutoCurvaABC item in produtos.Where(x => x.Classificacao == classe).OrderByDescending(i => i.ParticipacaoSubClasse).ToList())
                {
                    participacaoAcumulada += item.ParticipacaoSubClasse;
                    item.ValorAcumuladoSubClasse = participacaoAcumulada;

                    if (participacaoAcumulada < Classe.A || item.ParticipacaoSubClasse > Classe.A)
                    {
                        item.SubClasse = '1';
                    }
                    else if ((participacaoAcumulada >= Classe.A && participacaoAcumulada <= (Classe.A + Classe.B)) || (item.ParticipacaoSubClasse > Classe.C && item.ParticipacaoSubClasse < Classe.A))
                    {
                        item.SubClasse = '2';
                    }
                    else if ((participacaoAcumulada >= (Classe.A + Classe.B) && participacaoAcumulada <= (Classe.A + Classe.B + Classe.C)) || (item.ParticipacaoSubClasse > Classe.D && item.ParticipacaoSubClasse < Classe.B))
                    {
                        item.SubClasse = '3';
                    }
                    else
                    {
                        if (Classe.D > 0)
                        {
                            if (participacaoAcumulada > (Classe.A + Classe.B + Classe.C) || item.ParticipacaoSubClasse < Classe.D)
                            {
                                item.SubClasse = '4';
                                continue;
                            }
                        }
                        item.SubClasse = '1';
                    }
                }
            }
        }

        public static void ClassificarPorGrupoMercadologico(List<ProdutoCurvaABC> produtos)
        {
            Classe.AtualizaPercentualAbc("PROD_CLASS_ABC_FAMILIA");

            decimal participacaoAcumulada = 0;
            int posicaoRanking = 0;

            var parametroABCScopo = LinearMonitorCommons.Helper.RecuperarParametro<int>("PROD_CLASS_ABC_FAMILIA_NIVEL");

            switch (parametroABCScopo)
            {
                case (int)LinearMonitorCommons.ABCScopo.Familia:

                    // Products whose family code is not in this list are never visited and keep
                    // the values read from the query: class ' ' and rank 0.
                    foreach (Familia familia in Familia.Todas())
                    {
                        foreach (ProdutoCurvaABC item in produtos.Where(x => x.CodigoFamilia == familia.Id).OrderByDescending(x => x.ParticipacaoNoGrupoMercadologico).ToList())
                        {
                            posicaoRanking++;
                            participacaoAcumulada += item.ParticipacaoNoGrupoMercadologico;
                            // The running total here adds ParticipacaoNoGrupoMercadologico, so
                            // inside one group it climbs toward 100.
                            item.ClassePorGrupoMercadologico = ClasseNoGrupoMercadologico(participacaoAcumulada, item.ParticipacaoNoGrupoMercadologico);
                            item.PosicaoRankingPorGrupoMercadologico = posicaoRanking;
                        }
                        // Rank and running total restart for each group.
                        posicaoRanking = 0;
                        participacaoAcumulada = 0;
                    }

                    break;
                case (int)LinearMonitorCommons.ABCScopo.Departamento:
                    foreach (Departamento departamento in Departamento.Todos())
                    {
                        foreach (ProdutoCurvaABC item in produtos.Where(x => x.CodigoDepartamento == departamento.Id).OrderByDescending(x => x.ParticipacaoNoGrupoMercadologico).ToList())
                        {
                            posicaoRanking++;
                            participacaoAcumulada += item.ParticipacaoNoGrupoMercadologico;
                            item.ClassePorGrupoMercadologico = ClasseNoGrupoMercadologico(participacaoAcumulada, item.ParticipacaoNoGrupoMercadologico);
                            item.PosicaoRankingPorGrupoMercadologico = posicaoRanking;
                        }
                        posicaoRanking = 0;
                        participacaoAcumulada = 0;
                    }
                    break;
                case (int)LinearMonitorCommons.ABCScopo.Secao:
                    foreach (Secao secao in Secao.Todas())
                    {
                        foreach (ProdutoCurvaABC item in produtos.Where(x => x.CodigoSecao == secao.Id).OrderByDescending(x => x.ParticipacaoNoGrupoMercadologico).ToList())
                        {
                            posicaoRanking++;
                            participacaoAcumulada += item.ParticipacaoNoGrupoMercadologico;
                            item.ClassePorGrupoMercadologico = ClasseNoGrupoMercadologico(participacaoAcumulada, item.ParticipacaoNoGrupoMercadologico);
                            item.PosicaoRankingPorGrupoMercadologico = posicaoRanking;
                        }
                        posicaoRanking = 0;
                        participacaoAcumulada = 0;
                    }
                    break;
            }
        }

        /// <summary>
        /// For each product, calls Produto.AtualizarCurvaAbc with it, then points the object at
        /// es1abc before Gravar so that Salvar targets that table.
        /// </summary>
        public static void Atualizar(List<ProdutoCurvaABC> produtos)
        {
            foreach (var produto in produtos)
            {
                Produto.AtualizarCurvaAbc(produto);

                produto.NomeTabela = "es1abc";
                produto.Gravar();
            }
        }

        /// <summary>
        /// Writes code, company, rank, class and group fields for this product. It uses a selection
        /// condition on code and company when a row already exists, and an empty condition
        /// otherwise.
        /// </summary>
        public void Gravar()
        {
            campos.Clear();

            campos.Add(new Campo("es1_cod", CodigoProduto, "Integer"));
            campos.Add(new Campo("es1_empresa", CodigoEmpresaProduto, "Integer"));
            campos.Add(new Campo("es1_ranking", PosicaoRanking, "Integer"));
            // Stores class and sub-class together, for example 'B' and '2' as "B2".
            campos.Add(new Campo("es1_classe", String.Format("{0}{1}", this.Classificacao, Convert.ToString(this.SubClasse))));
            campos.Add(new Campo("es1_classgrupo", this.ClassePorGrupoMercadologico));
            campos.Add(new Campo("es1_rankinggrupo", this.PosicaoRankingPorGrupoMercadologico, "Integer"));

            string condicaoSelecao = "";

            if (Existe(this.CodigoProduto, this.CodigoEmpresaProduto))
            {
                condicaoSelecao = String.Format("es1_cod = {0}  and es1_empresa = {1}", this.CodigoProduto, this.CodigoEmpresaProduto);
                // Id is set only on the existing-row path, and it is set to the product code.
                this.Id = this.CodigoProduto;
            }

            Salvar(this, condicaoSelecao);
        }

        #endregion Metodos Estaticos

        #region Subclasse

        /// <summary>
        /// Shared percentage thresholds parsed from a parameter such as "80/15/5" or "70/20/5/5".
        /// The first three parts are A, B and C; a fourth part becomes D, otherwise D is 0.
        /// </summary>
        internal static class Classe
        {
            /// <summary>
            /// Loaded from PROD_CLASS_ABC the first time Classe is used. Fewer than three parts
            /// cause an index error, and a non-numeric part makes int.Parse throw.
            /// </summary>
            private static List<int> _percentualAbc = RecuperaListaClassificacaoAbc("PROD_CLASS_ABC");

            public static int A = _percentualAbc[0];

            public static int B = _percentualAbc[1];

            public static int C = _percentualAbc[2];

            public static int D = _percentualAbc.Count > 3 ? _percentualAbc[3] : 0;

            /// <summary>
            /// Replaces all four values at once; every later classification uses them until the
            /// next call.
            /// </summary>
            public static void AtualizaPercentualAbc(string parametro)
            {
                _percentualAbc = RecuperaListaClassificacaoAbc(parametro);

                A = _percentualAbc[0];
                B = _percentualAbc[1];
                C = _percentualAbc[2];
                D = _percentualAbc.Count > 3 ? _percentualAbc[3] : 0;
            }

            private static List<int> RecuperaListaClassificacaoAbc(string parametro)
            {
                return LinearMonitorCommons.Helper.RecuperarParametro<string>(parametro).Split('/').Select(int.Parse).ToList();
            }
        }

        #endregion Subclasse

        #region Metodos

        /// <summary>
        /// Same threshold rules as Classificar, returning the letter instead of setting it. With
        /// 50/30/20, a running total of 40 gives A, 70 gives B and 95 gives C, and a single share
        /// above 50 is A.
        /// </summary>
        private static char ClasseNoGrupoMercadologico(decimal valorAcumulado, decimal participacao)
        {
            if (valorAcumulado < Classe.A || participacao > Classe.A)
            {
                return 'A';
            }
            else if ((valorAcumulado >= Classe.A && valorAcumulado <= (Classe.A + Classe.B)) || (participacao > Classe.C && participacao < Classe.A))
            {
                return 'B';
            }
            else if ((valorAcumulado >= (Classe.A + Classe.B) && valorAcumulado <= (Classe.A + Classe.B + Classe.C)) || (participacao > Classe.D && participacao < Classe.B))
            {
                return 'C';
            }
            else
            {
                if (Classe.D > 0)
                {
                    if (valorAcumulado > (Classe.A + Classe.B + Classe.C) || participacao < Classe.D)
                    {
                        return 'D';
                    }
                }
                return 'A';
            }
        }

        /// <summary>
        /// Returns true when es1abc already has a row for this code and company, meaning the reader
        /// yields at least one row. Errors are logged and rethrown.
        /// </summary>
        private static bool Existe(long codigoProduto, long codigoEmpresa)
        {
            try
            {
                string comando = "select es1_cod from es1abc";
                comando += String.Format(" where es1_cod = {0} and es1_empresa = {1}", codigoProduto, codigoEmpresa);

                using (var cnn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var rd = DBHelper.RecuperaReader(comando, cnn))
                    {
                        return rd.Read();
                    }
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
                throw;
            }
        }

        #endregion Metodos
    }
}
