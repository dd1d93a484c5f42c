/*
 * Reads ERP products changed since the last recorded run, sends each to VipCommerce, and keeps a
 * local table that links ERP codes to VipCommerce ids. RecuperaPendentes sets the static
 * DataHoraUltimaIntegracao and returns one object per product. Integrar creates or updates the
 * product, records the returned id through GravarRegistroEnviado, and then pushes nutrition data
 * and price/stock data. After the batch, AtualizarDataHoraUltimoProcessamento writes the stored
 * mark back, and the next RecuperaPendentes compares against it through RecuperaUltimaData.
 * CriarEstruturaApi must have created the tracking tables before any of this runs.
 */
using ZenriVan.Models;
using MideZo.Model.VipCommerce.Api.InfoNutricional;
using MideZo.Model.VipCommerce.Api.Mercadologico;
using MideZo.Model.VipCommerce.Api.PrecoEstoque;
using MideZo.Model.VipCommerce.Api.RequisicaoHttp;
using MideZo.Model.VipCommerce.Api.UnidadeMedida;
using MideZo.Model.VipCommerce.Api.Volume;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;
using EvneNex;
using EvneNex.DB;

namespace MideZo.Model.VipCommerce.Api
{
    /// <summary>
    /// The DataContract attribute means only DataMember properties reach the JSON body.
    /// IgnoreDataMember properties stay local, as bookkeeping or unused fields.
    /// </summary>
    [DataContract]
    public class ProdutoVipCommerce : BaseModel
    {
        /// <summary>
        /// Primary key of the tracking row. It is null when the product has never been recorded,
        /// which makes the later replace insert a new row.
        /// </summary>
        [IgnoreDataMember]
        public int? Id { get; set; }
        [DataMember(Name = "categoria_id")]
        public int CategoriaId { get; set; }
        [DataMember(Name = "unidade_id")]
        public int UnidadeId { get; set; }
        [IgnoreDataMember]
        public string EnderecamentoId { get; set; }
        [DataMember(Name = "marca_id")]
        public string MarcaId { get; set; }
        [DataMember(Name = "codigo_barras")]
        public string CodigoBarras { get; set; }
        [IgnoreDataMember]
        public string CodigoProdutoSimilar { get; set; }
        [DataMember(Name = "quantidade_embalagem")]
        public int QuantidadeEmbalagem { get; set; }
        [DataMember(Name = "codigo_erp")]
        public int CodigoErp { get; set; }
        [DataMember(Name = "descricao")]
        public string Descricao { get; set; }
        [DataMember(Name = "subtitulo")]
        public string Subtitulo { get; set; }
        [DataMember(Name = "informacoes")]
        public string Informacoes { get; set; }
        [DataMember(Name = "preco")]
        public decimal Preco { get; set; }
        [IgnoreDataMember]
        public int Acrescimo { get; set; }
        [DataMember(Name = "estoque_loja")]
        public decimal EstoqueLoja { get; set; }
        [DataMember(Name = "estoque_seguranca")]
        public decimal EstoqueSeguranca { get; set; }
        [IgnoreDataMember]
        public int MaximoCliente { get; set; }
        [DataMember(Name = "sem_validacao_estoque")]
        public bool SemValidacaoEstoque { get; set; }
        [DataMember(Name = "unidade_diferente")]
        public bool UnidadeDiferente { get; set; }
        [IgnoreDataMember]
        public int QuantidadeUnidadeDiferente { get; set; }
        [DataMember(Name = "peso_liquido")]
        public decimal PesoLiquido { get; set; }
        [DataMember(Name = "peso_bruto")]
        public decimal PesoBruto { get; set; }
        [IgnoreDataMember]
        public string TipoEstoque { get; set; }
        [IgnoreDataMember]
        public int PrazoValidade { get; set; }
        [DataMember(Name = "bebida_alcoolica")]
        public bool BebidaAlcoolica { get; set; }
        [DataMember(Name = "desativado")]
        public bool Desativado { get; set; }
        [DataMember(Name = "pesavel")]
        public string Pesavel { get; set; }
        [IgnoreDataMember]
        public bool PermiteEscolhaMaturacao { get; set; }
        /// <summary>
        /// VipCommerce id of the product. Zero means it was never created remotely, and this value
        /// selects POST rather than PUT in Integrar.
        /// </summary>
        [IgnoreDataMember]
        public int CodigoVipCommerce { get; set; }       

        /// <summary>
        /// Used only for PUT. The contract resolver receives the JSON names of the four boolean
        /// flags that RecuperaPendentes always sets to false, so an update request is built with
        /// those names passed in.
        /// </summary>
        private static readonly JsonSerializerSettings param = new JsonSerializerSettings
        {
            ContractResolver = new IgnorePropertiesResolver(new[] { "sem_validacao_estoque",
                                                                    "unidade_diferente",
                                                                    "bebida_alcoolica",
                                                                    "desativado"})
        };

        [IgnoreDataMember]
        private string NomeTabelaEnviados;

        /// <summary>
        /// Shared by all instances. RecuperaPendentes sets it and
        /// AtualizarDataHoraUltimoProcessamento writes it, so the two must run in the same process,
        /// in that order.
        /// </summary>
        public static DateTime DataHoraUltimaIntegracao;

        public ProdutoVipCommerce()
        {            
            this.NomeTabelaEnviados = "produtos_enviados_api_vipcommerce";
        }

        /// <summary>
        /// Creates the eight tracking tables (departments, sections, categories, units, products,
        /// volumes, nutrition, price/stock) on one connection. The "if not exists" clause makes
        /// repeated calls harmless.
        /// </summary>
        public static void CriarEstruturaApi()
        {
            try
            {
                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    BaseModel.ExecutaQuery($"create table if not exists departamentos_enviados_api_vipcommerce (id int primary key auto_increment, codigo int not null default 0, descricao varchar(50) not null default '', ativo int(1) not null default 0, codigo_vipcommerce int not null default 0, index idx_descricao (codigo, descricao)) engine = {Repositorio.Ini.Engine} ", conexao);
                    BaseModel.ExecutaQuery($"create table if not exists secoes_enviados_api_vipcommerce (id int primary key auto_increment, codigo int not null default 0, descricao varchar(50) not null default '', ativo int(1) not null default 0, codigo_vipcommerce int not null default 0, index idx_descricao (codigo, descricao)) engine = {Repositorio.Ini.Engine}", conexao);
                    BaseModel.ExecutaQuery($"create table if not exists categorias_enviados_api_vipcommerce (id int primary key auto_increment, codigo int not null default 0, descricao varchar(50) not null default '', ativo int(1) not null default 0, codigo_vipcommerce int not null default 0, index idx_descricao (codigo, descricao)) engine = {Repositorio.Ini.Engine}", conexao);
                    BaseModel.ExecutaQuery($"create table if not exists unidades_enviados_api_vipcommerce (id int primary key auto_increment, sigla varchar(2) not null default '', descricao varchar(50) not null default '', codigo_vipcommerce int not null default 0, index idx_sigla_descricao (sigla,descricao)) engine = {Repositorio.Ini.Engine}", conexao);
                    // The product table indexes codigo_produto, because RecuperaPendentes
                    // left-joins on it. data_hora_ultima_alteracao is nullable, and a null in that
                    // column is what RecuperaUltimaData treats as having no mark.
                    BaseModel.ExecutaQuery($"create table if not exists produtos_enviados_api_vipcommerce (id int primary key auto_increment, codigo_produto int not null default 0, data_hora_ultima_alteracao datetime null default null, codigo_vipcommerce int not null default 0, index idx_codigo (codigo_produto), index idx_data (data_hora_ultima_alteracao), index idx_vip (codigo_vipcommerce)) engine = {Repositorio.Ini.Engine}", conexao);
                    BaseModel.ExecutaQuery($"create table if not exists volumes_enviados_api_vipcommerce (id int primary key auto_increment, codigo_produto int not null default 0, codigo_barras varchar(20) not null default '', quantidade decimal(16,3) not null default 0, codigo_vipcommerce int not null default 0, index idx_codigo (codigo_produto, codigo_barras), index idx_vip (codigo_vipcommerce)) engine = {Repositorio.Ini.Engine}", conexao);
                    BaseModel.ExecutaQuery($"create table if not exists informacoes_nutricionais_enviados_api_vipcommerce (id int primary key auto_increment, codigo_informacao_nutricional int not null default 0, codigo_produto int not null default 0, codigo_vipcommerce int not null default 0) engine = {Repositorio.Ini.Engine}", conexao);
                    BaseModel.ExecutaQuery($"create table if not exists precos_estoques_enviados_api_vipcommerce (id int primary key auto_increment, codigo_produto int not null default 0, codigo_empresa int not null default 0, codigo_vipcommerce int not null default 0) engine = {Repositorio.Ini.Engine}", conexao);
                }

            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Returns every product flagged for the online store whose ERP change timestamp is at or
        /// after the last recorded run. The list is empty when nothing changed.
        /// </summary>
        public static List<ProdutoVipCommerce> RecuperaPendentes()
        {
            try
            {
                List<ProdutoVipCommerce> produtos = new List<ProdutoVipCommerce>();

                // The mark is taken before the query runs. ERP changes saved while the batch is
                // running then carry a time at or after the mark and are selected again on the
                // next run.
                DataHoraUltimaIntegracao = DateTime.Now;

                // The inner join to secoes_enviados_api_vipcommerce keeps only products whose
                // section has already been sent, and it supplies the category id. The left join to
                // the product tracking table yields the existing row id and VipCommerce id, or 0
                // for new products. The GROUP BY on es1_cod gives one row per product across the
                // configured companies, and HAVING compares the combined date+time with the last
                // run mark.
                string sql = $@"SELECT 
                                e.id,
                                cast(concat(dt_alt, ' ',hr_alt) AS DATETIME) as data_hora_ultima_atualizacao,
                                a.descricao AS descricaoweb, 
                                c.es1_desc AS descricaosistema, 
                                a.es1_cod, 
                                b.es1_observacao,
                                c.es1_codbarra, 
                                a.inf, 
                                IF(ISNULL(b.es2_qatu),0, b.es2_qatu) AS es2_qatu, 
                                b.es1_um AS um, 
                                b.es1_prvarejo AS vendaweb, 
                                b.es1_prcusto AS custo, 
                                a.situacao, 
                                IF(ISNULL(a.qtd_dias),0,a.qtd_dias) * b.es1_giro AS estoque_seguranca, 
                                b.es1_qembv AS codigoembalagem, 
                                IF(ISNULL(c.es1_convun),0,c.es1_convun) AS qtdeembalagem, 
                                IF(ISNULL(b.es1_pesavel),0,b.es1_pesavel) AS es1_pesavel, 
                                a.dt_alt AS dtalterados, 
                                b.es1_pesol, 
                                b.es1_pesob,
                                d.codigo_vipcommerce,
                                if(e.codigo_vipcommerce is null, 0, e.codigo_vipcommerce) as codigo_vipcommerce_produto
                                FROM es1_web a
                                INNER JOIN es1 b ON a.es1_cod = b.es1_cod AND a.es1_empresa = b.es1_empresa
                                INNER JOIN es1p c ON b.es1_cod = c.es1_cod
                                INNER JOIN secoes_enviados_api_vipcommerce d ON d.codigo = a.codigo_sec
                                LEFT JOIN produtos_enviados_api_vipcommerce e on e.codigo_produto = a.es1_cod
                                WHERE b.es1_lojavirtual = 1 AND a.es1_empresa in ({FilialVipCommerce.RecuperaEmpresasConfiguradas()}) 
                                GROUP BY a.es1_cod
                                having data_hora_ultima_atualizacao >= '{RecuperaUltimaData()}'";

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var r = DBHelper.RecuperaReader(sql, conexao))
                    {
                        while (r.Read())
                        {
                            ProdutoVipCommerce produto = new ProdutoVipCommerce();

                            // id comes from the left join, so it is null for products never
                            // recorded.
                            produto.Id = r.IsDBNull(r.GetOrdinal("id")) == false ? r.GetInt32(r.GetOrdinal("id")) : (int?)null;
                            produto.CodigoErp = r.GetInt32(r.GetOrdinal("es1_cod"));
                            // Converts the ERP unit code to the VipCommerce unit id, using the
                            // unit tracking data.
                            produto.UnidadeId = UnidadeVipCommerce.RecuperaCodigoVipCommerce(r.GetString(r.GetOrdinal("um")));
                            // This is the section's VipCommerce code from the join, and it is sent
                            // as categoria_id.
                            produto.CategoriaId = r.GetInt32(r.GetOrdinal("codigo_vipcommerce"));
                            produto.CodigoBarras = r.GetString(r.GetOrdinal("es1_codbarra"));
                            // Uses the conversion quantity unless it is zero, in which case the
                            // package code is used. For example, qtdeembalagem 0 and
                            // codigoembalagem 12 give 12. Convert.ToInt32 rounds half to even, so
                            // 2.5 becomes 2.
                            produto.QuantidadeEmbalagem = r.GetDecimal(r.GetOrdinal("qtdeembalagem")) == 0 ? Convert.ToInt32(r.GetDecimal(r.GetOrdinal("codigoembalagem"))) : Convert.ToInt32(r.GetDecimal(r.GetOrdinal("qtdeembalagem")));
                            produto.Descricao = Util.ObrigaAlfa(r.GetString(r.GetOrdinal("descricaoweb")));
                            produto.Subtitulo = Util.ObrigaAlfa(r.GetString(r.GetOrdinal("descricaosistema")));
                            produto.Informacoes = Util.ObrigaAlfa(r.GetString(r.GetOrdinal("inf")));
                            produto.Preco = r.GetDecimal(r.GetOrdinal("vendaweb"));
                            // Negative ERP stock is sent as zero, so -3 becomes 0. Safety stock is
                            // clamped the same way on the next line.
                            produto.EstoqueLoja = r.GetDecimal(r.GetOrdinal("es2_qatu")) < 0 ? 0 : r.GetDecimal(r.GetOrdinal("es2_qatu"));
                            produto.EstoqueSeguranca = r.GetDecimal(r.GetOrdinal("estoque_seguranca")) < 0 ? 0 : r.GetDecimal(r.GetOrdinal("estoque_seguranca"));
                            produto.SemValidacaoEstoque = false;
                            produto.UnidadeDiferente = false;
                            produto.PesoLiquido = r.GetDecimal(r.GetOrdinal("es1_pesol"));
                            produto.PesoBruto = r.GetDecimal(r.GetOrdinal("es1_pesob"));
                            produto.BebidaAlcoolica = false;
                            produto.Desativado = false;
                            // The ERP flag "1" becomes "S" and every other value becomes "N".
                            produto.Pesavel = r.GetString(r.GetOrdinal("es1_pesavel")) == "1" ? "S" : "N";
                            // This reads the tracking table value, so a product created in an
                            // earlier run gets a PUT instead of another POST.
                            produto.CodigoVipCommerce = r.GetInt32(r.GetOrdinal("codigo_vipcommerce_produto"));                            

                            produtos.Add(produto);

                        }
                    }
                }

                return produtos;
            }
            catch (Exception erro)
            {

                throw erro;
            }
        }

        /// <summary>
        /// Sends the product, records the outcome, and, only on a success status, integrates
        /// nutrition and then price/stock using the VipCommerce id. Returns whether the product
        /// request succeeded.
        /// </summary>
        public bool Integrar()
        {
            try
            {
                Integracao integracao = new Integracao(Integracao.IdIntegracao.VipCommerceApi);

                string json;
                System.Net.Http.HttpResponseMessage response;

                //Verifica se deve atualizar ou criar o produto
                if(this.CodigoVipCommerce == 0)
                {                    
                    // Creation serializes every DataMember with default settings.
                    json = JsonConvert.SerializeObject(this);
                    response = Http.Post(integracao.BaseUrl + RecuperaRota(Mercadologico.ClassificacaoMercadologicaVipCommerce.TipoRequisicao.Post), json);
                }
                else
                {
                    // An update uses the settings in param, and the route carries the known
                    // VipCommerce id.
                    json = JsonConvert.SerializeObject(this, param);
                    response = Http.Put(integracao.BaseUrl + RecuperaRota(Mercadologico.ClassificacaoMercadologicaVipCommerce.TipoRequisicao.Put), json);
                }

                // This must run before the dependent calls. On a successful POST it fills
                // CodigoVipCommerce from the response, and the nutrition and price/stock calls
                // need that id.
                bool integrado = GravarRegistroEnviado(response);

                if (response.IsSuccessStatusCode)
                {
                    InfoNutricionalVipCommerce informacoesNutricionais = new InfoNutricionalVipCommerce(this.CodigoErp, this.CodigoVipCommerce);

                    informacoesNutricionais.Integrar();
                }

                if (response.IsSuccessStatusCode)
                {
                    // Runs only after a successful product request, and receives the ERP code and
                    // the VipCommerce id just recorded.
                    PrecoEstoqueVipCommerce.Integrar(this.CodigoErp, this.CodigoVipCommerce);
                }

                return integrado;
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// On a success status, stores the mapping of ERP code to VipCommerce id. Returns the
        /// success flag and writes nothing on failure.
        /// </summary>
        public bool GravarRegistroEnviado(System.Net.Http.HttpResponseMessage response)
        {
            try
            {
                if (response.IsSuccessStatusCode)
                {
                    //Verifica se a requisição foi de post para verificar se deve guardar o código (id) do registro no vipcommerce.
                    if (response.RequestMessage.Method.Method == "POST")
                    {
                        // Only a POST response carries the new id. The body is read synchronously
                        // through Result and parsed as ResponseHttp, whose Data.Id becomes the
                        // product's VipCommerce id.
                        ResponseHttp r = Newtonsoft.Json.JsonConvert.DeserializeObject<ResponseHttp>(response.Content.ReadAsStringAsync().Result);

                        //Verifica se o registro do produto já foi guardado em algum momento
                        if (this.CodigoVipCommerce == 0)                        
                            this.CodigoVipCommerce = r.Data.Id;                        
                    }

                    // MySQL REPLACE with a null id inserts a new auto-increment row, and with an
                    // existing id it deletes that row and inserts a fresh one. Unlisted columns
                    // such as data_hora_ultima_alteracao therefore go back to their default, null,
                    // until AtualizarDataHoraUltimoProcessamento runs.
                    ExecutaQuery($@"replace into {NomeTabelaEnviados} (id, codigo_produto, codigo_vipcommerce) values ({(!this.Id.HasValue ? "null" : this.Id.ToString())}," + 
                                                                                                                    $@"{this.CodigoErp}," +
                                                                                                                    $@"{this.CodigoVipCommerce})");
                }

                return response.IsSuccessStatusCode;
            }
            catch (Exception)
            {

                throw;
            }
        }

        /// <summary>
        /// Writes the mark captured by RecuperaPendentes to every row of the product tracking
        /// table. Call it once after the batch, because RecuperaUltimaData reads this column to
        /// filter the next run.
        /// </summary>
        public static void AtualizarDataHoraUltimoProcessamento()
        {
            try
            {
                DBHelper.ExecutaInstrucaoSQL("update produtos_enviados_api_vipcommerce set data_hora_ultima_alteracao = '" +
                         LinearMonitorCommons.Helper.FormataData(DataHoraUltimaIntegracao) + "'");
            }
            catch (Exception ex)
            {
                // The error is logged with the current method and then rethrown, so the caller
                // still sees the failure.
                DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());

                throw;
            }
        }

        /// <summary>
        /// Builds the relative path: POST uses the fixed product endpoint, and PUT inserts
        /// CodigoVipCommerce into the update endpoint.
        /// </summary>
        public string RecuperaRota(ClassificacaoMercadologicaVipCommerce.TipoRequisicao tipoRequisicao)
        {
            string rota;

            if (tipoRequisicao == ClassificacaoMercadologicaVipCommerce.TipoRequisicao.Post)
            {
                rota = string.Format(EndPoint.POST_PRODUTO);
            }
            else
            {
                rota = string.Format(EndPoint.PUT_PRODUTO, this.CodigoVipCommerce);
            }

            return rota;
        }

        /// <summary>
        /// Returns the latest stored mark formatted for a SQL literal, or a fixed default timestamp
        /// when the table is empty or holds no mark.
        /// </summary>
        private static string RecuperaUltimaData()
        {
            try
            {
                // In MySQL, nulls sort last in descending order, so the first row is the greatest
                // non-null date. It is null only when every row is null.
                string sql = "select data_hora_ultima_alteracao from produtos_enviados_api_vipcommerce order by 1 desc limit 1";

                using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var r = DBHelper.RecuperaReader(sql, conexao))
                    {
                        if (r.Read())
                        {
                            if (r.IsDBNull(0))
                                return "2001-01-01 00:00:00"; //data default de busca
                            else
                                return LinearMonitorCommons.Helper.FormataData(r.GetDateTime(0));
                        }
                        else
                        {
                            return "2001-01-01 00:00:00"; //data default de busca
                        }
                    }
                }
            }
            catch
            {

                throw;
            }
        }        
    }
}
