/*
 * Finds local client, supplier and contact records that differ from the copies stored in
 * parceiros_sgweb_dados and passes each one to Integrar. EnviarParceiros drives the run. It makes
 * sure the persistent tables exist and builds a fresh snapshot table from cg1, cg2 and their _tel
 * tables. It then writes validation messages and priorities into the snapshot and compares it with
 * the stored table, handling new or changed partners first, then contacts, then deletions. The
 * snapshot's generated name is passed to every reader. Each reader opens its own connection, maps
 * rows to Parceiros objects, and logs then rethrows any error.
 */
using MideZo.Model.SGWeb.Autenticacao;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Text;
using EvneNex;
using EvneNex.DB;
using static EvneNex.Repositorio;

namespace MideZo.Model.SGWeb.ParceirosClienteFornecedor
{
    /// <summary>
    /// Each instance is one partner record for integration. The static methods hold the workflow
    /// that builds, validates and processes the snapshot.
    /// </summary>
    public class Parceiros : BasePayloadCadastro
    {
        /// <summary>
        /// Reads pending rows that carry a client or supplier code, one Parceiros per row. A null
        /// or empty table name returns an empty list without touching the database. Rows where both
        /// codes are 0 hold only contact keys and are left to RecuperaPendentesContatos.
        /// </summary>
        public List<Parceiros> RecuperaPendentesClientesFornecedores(string tabela)
        {
            List<Parceiros> registros = new List<Parceiros>();
            string query;

            try
            {
                if (!string.IsNullOrEmpty(tabela))
                {
                    query = RetornaQueryRegistrosPendentes(tabela, false);

                    using (IDbConnection conexaoLocal = DBHelper.ConexaoBD(BancoConexao.velrivel))
                    {
                        using (var dados = DBHelper.RecuperaReader(query, conexaoLocal, -1, CommandBehavior.Default))
                        {
                            while (dados.Read())
                            {
                                Parceiros parceiro = new Parceiros();

                                // The query coalesces both codes to 0, so GetInt32 never meets
                                // NULL here.
                                parceiro.IdCliente = dados.GetInt32(dados.GetOrdinal("cg1_cod"));
                                parceiro.IdFornecedor = dados.GetInt32(dados.GetOrdinal("cg2_cod"));

                                if (parceiro.IdCliente != 0 || parceiro.IdFornecedor != 0)
                                {
                                    // Both characteristics are added when a merged row holds both
                                    // codes. For example, cg1_cod 5 and cg2_cod 8 give Cliente and
                                    // Fornecedor.
                                    if (parceiro.IdCliente > 0)
                                        parceiro.Caracteristicas.Add((int)Caracteristica.Cliente);

                                    if (parceiro.IdFornecedor > 0)
                                        parceiro.Caracteristicas.Add((int)Caracteristica.Fornecedor);

                                    parceiro.Email = dados.GetString(dados.GetOrdinal("email"));
                                    parceiro.Telefone = dados.GetString(dados.GetOrdinal("telefone"));
                                    // Upper-cased so the lower-case 'f' column default still
                                    // matches "F". Any other value takes the legal-person branch.
                                    parceiro.TipoPessoa = dados.GetString(dados.GetOrdinal("tipopessoa")).ToUpper();

                                    if (parceiro.TipoPessoa.Equals("F")) //Pessoa física
                                    {
                                        parceiro.PessoaFisica = new PessoaFisica();

                                        parceiro.PessoaFisica.Cpf = dados.GetString(dados.GetOrdinal("cpf"));
                                        parceiro.PessoaFisica.Nome = dados.GetString(dados.GetOrdinal("nome"));
                                        parceiro.PessoaFisica.SobreNome = dados.GetString(dados.GetOrdinal("fantasia"));

                                        // The query coalesces dtnascimento to '', so a missing
                                        // date arrives as an empty string and skips
                                        // Convert.ToDateTime, which parses with the current
                                        // culture.
                                        string dtNasc = dados.GetString(dados.GetOrdinal("dtnascimento"));

                                        if (!string.IsNullOrEmpty(dtNasc))
                                            parceiro.PessoaFisica.DataNascimento = Convert.ToDateTime(dtNasc);
                                    }
                                    else
                                    {
                                        parceiro.PessoaJuridica = new PessoaJuridica();

                                        parceiro.PessoaJuridica.Cnpj = dados.GetString(dados.GetOrdinal("cnpj"));
                                        parceiro.PessoaJuridica.RazaoSocial = dados.GetString(dados.GetOrdinal("nome"));
                                        parceiro.PessoaJuridica.NomeFantasia = dados.GetString(dados.GetOrdinal("fantasia"));
                                    }

                                    // id and id_sgweb come from the left-joined
                                    // parceiros_sgweb_dados row. Both are 0 when the partner has
                                    // no stored row yet.
                                    parceiro.IdSistemaWeb = dados.GetInt64(dados.GetOrdinal("id_sgweb"));
                                    parceiro.Id = dados.GetInt64(dados.GetOrdinal("id"));
                                    parceiro.Apagar = false;
                                    // EnviarParceiros sets prioridade to -1 for rows matched in
                                    // sgwebprioridades; other rows keep the column default 0. This
                                    // value later decides the processing order.
                                    parceiro.IntegracaoPrioritaria = dados.GetInt16(dados.GetOrdinal("prioridade"));
                                    parceiro.MsgErro = dados.GetString(dados.GetOrdinal("msgerro"));

                                    parceiro.AlimentaValoresCorrentes(dados);

                                    registros.Add(parceiro);
                                }
                            }
                        }
                    }

                    return registros;
                }
            }
            catch (Exception error)
            {
                DBHelper.TrataErroLog(error, MethodBase.GetCurrentMethod());
                throw;
            }

            // A null or empty table name falls through to here and returns the still-empty list.
            return registros;
        }

        /// <summary>
        /// Maps rows the same way as RecuperaPendentesClientesFornecedores, but keyed on the
        /// contact columns: a row is kept only when cg1_chave or cg2_chave is non-zero. Because the
        /// snapshot merges rows by document, a kept row may also carry client or supplier codes.
        /// The query is built with contato set, and prioridade and msgerro are not read here.
        /// </summary>
        public List<Parceiros> RecuperaPendentesContatos(string tabela)
        {
            List<Parceiros> registros = new List<Parceiros>();
            string query;

            try
            {
                if (!string.IsNullOrEmpty(tabela))
                {
                    query = RetornaQueryRegistrosPendentes(tabela, true);

                    using (IDbConnection conexaoLocal = DBHelper.ConexaoBD(BancoConexao.velrivel))
                    {
                        using (var dados = DBHelper.RecuperaReader(query, conexaoLocal, -1, CommandBehavior.Default))
                        {
                            while (dados.Read())
                            {
                                Parceiros parceiro = new Parceiros();

                                parceiro.IdCliente = dados.GetInt32(dados.GetOrdinal("cg1_cod"));
                                parceiro.IdFornecedor = dados.GetInt32(dados.GetOrdinal("cg2_cod"));
                                parceiro.IdContatoCliente = dados.GetInt32(dados.GetOrdinal("cg1_chave"));
                                parceiro.IdContatoFornecedor = dados.GetInt32(dados.GetOrdinal("cg2_chave"));

                                if (parceiro.IdContatoCliente != 0 || parceiro.IdContatoFornecedor != 0)
                                {
                                    // Contato is added first, then Cliente and Fornecedor for any
                                    // codes the same merged row holds.
                                    if (parceiro.IdContatoCliente > 0 || parceiro.IdContatoFornecedor > 0)
                                        parceiro.Caracteristicas.Add((int)Caracteristica.Contato);

                                    if (parceiro.IdCliente > 0)
                                        parceiro.Caracteristicas.Add((int)Caracteristica.Cliente);

                                    if (parceiro.IdFornecedor > 0)
                                        parceiro.Caracteristicas.Add((int)Caracteristica.Fornecedor);

                                    parceiro.Email = dados.GetString(dados.GetOrdinal("email"));
                                    parceiro.Telefone = dados.GetString(dados.GetOrdinal("telefone"));
                                    parceiro.TipoPessoa = dados.GetString(dados.GetOrdinal("tipopessoa")).ToUpper();

                                    if (parceiro.TipoPessoa.Equals("F")) //Pessoa física
                                    {
                                        parceiro.PessoaFisica = new PessoaFisica();

                                        parceiro.PessoaFisica.Cpf = dados.GetString(dados.GetOrdinal("cpf"));
                                        parceiro.PessoaFisica.Nome = dados.GetString(dados.GetOrdinal("nome"));
                                        parceiro.PessoaFisica.SobreNome = dados.GetString(dados.GetOrdinal("fantasia"));

                                        string dtNasc = dados.GetString(dados.GetOrdinal("dtnascimento"));

                                        if (!string.IsNullOrEmpty(dtNasc))
                                            parceiro.PessoaFisica.DataNascimento = Convert.ToDateTime(dtNasc);
                                    }
                                    else
                                    {
                                        parceiro.PessoaJuridica = new PessoaJuridica();

                                        parceiro.PessoaJuridica.Cnpj = dados.GetString(dados.GetOrdinal("cnpj"));
                                        parceiro.PessoaJuridica.RazaoSocial = dados.GetString(dados.GetOrdinal("nome"));
                                        parceiro.PessoaJuridica.NomeFantasia = dados.GetString(dados.GetOrdinal("fantasia"));
                                    }

                                    // Both ids are 0 for a contact with no stored row in
                                    // parceiros_sgweb_dados.
                                    parceiro.IdSistemaWeb = dados.GetInt64(dados.GetOrdinal("id_sgweb"));
                                    parceiro.Id = dados.GetInt64(dados.GetOrdinal("id"));
                                    parceiro.Apagar = false;

                                    parceiro.AlimentaValoresCorrentes(dados);

                                    registros.Add(parceiro);
                                }
                            }
                        }
                    }

                    return registros;
                }
            }
            catch (Exception error)
            {
                DBHelper.TrataErroLog(error, MethodBase.GetCurrentMethod());
                throw;
            }

            return registros;
        }

        /// <summary>
        /// Lists partners stored in parceiros_sgweb_dados with a positive id_sgweb whose four-key
        /// combination no longer appears in the snapshot. Only the two ids are read. Apagar is set
        /// to true here, while the pending readers set it to false.
        /// </summary>
        public List<Parceiros> RecuperaRegistrosExcluidos(string tabela)
        {
            List<Parceiros> registros = new List<Parceiros>();

            try
            {
                if (!string.IsNullOrEmpty(tabela))
                {
                    string query = RetornaRegistrosExcluidos(tabela);

                    using (IDbConnection conexaoLocal = DBHelper.ConexaoBD(BancoConexao.velrivel))
                    {
                        using (var dados = DBHelper.RecuperaReader(query, conexaoLocal, -1, CommandBehavior.Default))
                        {
                            while (dados.Read())
                            {
                                Parceiros parceiro = new Parceiros();

                                parceiro.IdSistemaWeb = dados.GetInt64(dados.GetOrdinal("id_sgweb"));
                                parceiro.Id = dados.GetInt64(dados.GetOrdinal("id"));
                                parceiro.Apagar = true;

                                parceiro.AlimentaValoresCorrentes(dados);

                                registros.Add(parceiro);
                            }
                        }
                    }

                    return registros;
                }
            }
            catch (Exception error)
            {
                DBHelper.TrataErroLog(error, MethodBase.GetCurrentMethod());
                throw;
            }

            return registros;
        }

        /// <summary>
        /// Loads the stored credentials with CarregarConfig and checks them. The result is false
        /// when both are empty or when either breaks the format rules below, for example a
        /// 34-character access code or a password containing a space. Otherwise the result is the
        /// UsaCadastroParceiros setting.
        /// </summary>
        public static bool ExisteConfiguracao()
        {
            try
            {
                TokenBody tokenBody = new TokenBody();
                tokenBody.CarregarConfig();

                // Se os dados da autenticação estão vazios, então certamente não tem a configuração
                if (String.IsNullOrEmpty(tokenBody.CodigoAcesso) && String.IsNullOrEmpty(tokenBody.SenhaAcesso))
                    return false;

                //Caso o código de acesso tenha menos que 35 caracteres ou contenha algum espaço 
                //ou a senha seja maior que 50 ou contenha algum espaço, então a configuração é inválida.
                if (tokenBody.CodigoAcesso.Length < 35 || tokenBody.CodigoAcesso.Contains(' ') ||
                    tokenBody.SenhaAcesso.Length > 50 || tokenBody.SenhaAcesso.Contains(' '))
                    return false;

                return tokenBody.UsaCadastroParceiros;
            }
            catch (Exception error)
            {
                DBHelper.TrataErroLog(error, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Adds msgerro to the snapshot and fills it. Active rows (ativo = 1) with person type F
        /// are checked for a valid CPF and a name, and all other types for a valid CNPJ and a
        /// corporate name. Rows with ativo 0 get one fixed message. All rows are read on one
        /// connection before the updates run on a second one.
        /// </summary>
        private static void ValidaParceiros(string tabela)
        {
            try
            {
                // The snapshot is created without msgerro, and the pending-row query selects
                // a.msgerro, so this column must exist before the readers run.
                DBHelper.ExecutaInstrucaoSQL($"alter table {tabela} add column msgerro varchar(250) default ''");

                List<Parceiros> dados = new List<Parceiros>();

                string queryCpfCnpj = "select id,tipopessoa,cpf,cnpj,nome from " + tabela + " where ativo = 1";

                using (var conexaoLocal = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var resultadoDb = DBHelper.RecuperaReader(queryCpfCnpj, conexaoLocal, -1, CommandBehavior.Default))
                    {
                        while (resultadoDb.Read())
                        {
                            Parceiros parceiro = new Parceiros
                            {
                                Id = resultadoDb.GetInt32(resultadoDb.GetOrdinal("id")),
                                TipoPessoa = resultadoDb.GetString(resultadoDb.GetOrdinal("tipopessoa")).ToUpper()
                            };

                            if (parceiro.TipoPessoa == "F")
                            {
                                parceiro.PessoaFisica = new PessoaFisica
                                {
                                    Cpf = resultadoDb.GetString(resultadoDb.GetOrdinal("cpf")),
                                    Nome = resultadoDb.GetString(resultadoDb.GetOrdinal("nome")),
                                };
                            }
                            else
                            {
                                parceiro.PessoaJuridica = new PessoaJuridica
                                {
                                    Cnpj = resultadoDb.GetString(resultadoDb.GetOrdinal("cnpj")),
                                    RazaoSocial = resultadoDb.GetString(resultadoDb.GetOrdinal("nome"))
                                };
                            }
                            dados.Add(parceiro);
                        }
                    }
                }

                using (var conLocal = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    foreach (var item in dados)
                    {
                        // Starts as null. C# concatenation treats null as empty, so each failed
                        // check appends its text ending in '|'. For example, a bad CPF plus an
                        // empty name give two messages in one string.
                        string msgerro = null;

                        //Validar CPF
                        if (item.TipoPessoa == "F")
                        {
                            if (item.PessoaFisica != null)
                            {
                                if (!EvneNex.Util.ValidaCPF(item.PessoaFisica.Cpf))
                                    msgerro += $"O CPF:{item.PessoaFisica.Cpf} não é válido|";

                                if (string.IsNullOrEmpty(item.PessoaFisica.Nome))
                                    msgerro += "Não informado o nome do Parceiro|";
                            }
                        }
                        else
                        {
                            if (item.PessoaJuridica != null)
                            {
                                if (!EvneNex.Util.ValidaCNPJ(item.PessoaJuridica.Cnpj))
                                    msgerro += $"O CNPJ: {item.PessoaJuridica.Cnpj} não é válido|";

                                if (string.IsNullOrEmpty(item.PessoaJuridica.RazaoSocial))
                                    msgerro += "Não informado a razão social|";
                            }
                        }

                        // Rows that pass every check keep the column default ''.
                        if (!string.IsNullOrEmpty(msgerro))
                        {
                            // Backslashes are doubled and single quotes repeated so the message,
                            // which can contain the CPF or CNPJ text, stays inside the
                            // single-quoted SQL literal below.
                            msgerro = msgerro.Replace("\\", "\\\\").Replace("'", "''");
                            DBHelper.ExecutaInstrucaoSQL($"update {tabela} set msgerro = '{msgerro}' where id = {item.Id}", conLocal);
                        }
                    }

                    // Inactive rows were never loaded above, so this single statement marks them.
                    DBHelper.ExecutaInstrucaoSQL($"update {tabela} set msgerro = 'O parceiro está inativo no sistema' where ativo = 0", conLocal);
                }

                dados = null;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Runs the whole sync and returns true once the snapshot table is dropped. Order matters:
        /// the persistent tables and the snapshot must exist before validation, and msgerro and
        /// prioridade must be added before the readers, because their query selects a.msgerro and
        /// a.prioridade. Pending clients and suppliers go to Integrar first, then contacts, then
        /// deletions.
        /// </summary>
        public static bool EnviarParceiros()
        {
            CriarTabela();
            string tabela = CriarTabelasDados();
            ValidaParceiros(tabela);

            using (var con = DBHelper.ConexaoBD(BancoConexao.velrivel))
            {
                #region Criando indices

                try
                {
                    // Indexes the four key columns that every join with the snapshot uses. Any
                    // error here, such as an index left from an earlier run, is swallowed so the
                    // run goes on.
                    BaseModel.ExecutaQuery("alter table parceiros_sgweb_dados add index idx1(cg1_cod)", con);
                    BaseModel.ExecutaQuery("alter table parceiros_sgweb_dados add index idx2(cg1_chave)", con);
                    BaseModel.ExecutaQuery("alter table parceiros_sgweb_dados add index idx3(cg2_cod)", con);
                    BaseModel.ExecutaQuery("alter table parceiros_sgweb_dados add index idx4(cg2_chave)", con);
                    BaseModel.ExecutaQuery("alter table parceiros_sgweb_dados add index idx5(cg1_cod, cg1_chave, cg2_cod, cg2_chave)", con);
                }
                catch { }
                #endregion

                // Adds prioridade with default 0 to every snapshot row; only the two updates below
                // lower it.
                StringBuilder sql = new StringBuilder($"alter table {tabela} add column prioridade smallint(1) default 0");
                DBHelper.ExecutaInstrucaoSQL(sql.ToString(), con);

                // Rows whose client code appears in sgwebprioridades with type 'C' and integrado =
                // 0 get -1. The next statement does the same for supplier codes with type 'F'.
                sql = new StringBuilder($"update {tabela} a ");
                sql.Append(" inner join sgwebprioridades b on a.cg1_cod = b.codclientefornec and b.tipoclientefornec = 'C' ");
                sql.Append(" set prioridade = -1 ");
                sql.Append(" where b.integrado = 0 ");

                DBHelper.ExecutaInstrucaoSQL(sql.ToString(), con);

                sql = new StringBuilder($"update {tabela} a ");
                sql.Append(" inner join sgwebprioridades b on a.cg2_cod = b.codclientefornec and b.tipoclientefornec = 'F' ");
                sql.Append(" set prioridade = -1 ");
                sql.Append(" where b.integrado = 0 ");

                DBHelper.ExecutaInstrucaoSQL(sql.ToString(), con);

                Parceiros parc = new Parceiros();

                #region Integração pendentes

                var listClienteFornecedor = parc.RecuperaPendentesClientesFornecedores(tabela);
                // Ascending order puts rows with priority -1 before rows with 0. A failure on one
                // partner is logged, and the loop moves on to the next.
                foreach (Parceiros parceiro in listClienteFornecedor.OrderBy(p => p.IntegracaoPrioritaria))
                {
                    try
                    {
                        parceiro.Integrar();
                    }
                    catch (Exception error)
                    {
                        DBHelper.TrataErroLog(error, MethodBase.GetCurrentMethod());
                    }
                }
                #endregion

                #region Atualização
                // Contacts are sorted the same way, though RecuperaPendentesContatos does not read
                // prioridade itself.
                var listContatos = parc.RecuperaPendentesContatos(tabela).OrderBy(p => p.IntegracaoPrioritaria);
                foreach (Parceiros parceiro in listContatos)
                {
                    try
                    {
                        // Each contact goes through Integrar and then VincularContato. A failure
                        // here is logged and rethrown, which ends the run: later contacts, all
                        // deletions and the table drop are skipped.
                        parceiro.Integrar();
                        parceiro.VincularContato();
                    }
                    catch (Exception error)
                    {
                        DBHelper.TrataErroLog(error, MethodBase.GetCurrentMethod());
                        throw;
                    }
                }
                #endregion

                #region Exclusão
                var listExcluidos = parc.RecuperaRegistrosExcluidos(tabela).OrderBy(p => p.IntegracaoPrioritaria);

                foreach (Parceiros parceiro in listExcluidos)
                {
                    try
                    {
                        parceiro.Integrar();
                    }
                    catch (Exception error)
                    {
                        DBHelper.TrataErroLog(error, MethodBase.GetCurrentMethod());
                        // A failed deletion is logged, and the next one is tried.
                        continue;
                    }
                }
                #endregion

                try
                {
                    // The snapshot serves only this run, so it is dropped before returning true.
                    BaseModel.ExecutaQuery($"drop table if exists {tabela}", con);

                    return true;
                }
                catch (Exception error)
                {
                    DBHelper.TrataErroLog(error, MethodBase.GetCurrentMethod());
                    throw;
                }
            }
        }

        /// <summary>
        /// Creates the two persistent tables when they are absent and leaves existing ones
        /// unchanged. parceiros_sgweb_dados holds the stored copy of each partner under cg1_cod,
        /// cg1_chave, cg2_cod and cg2_chave together with id_sgweb. parceiros_sgweb has columns for
        /// operation results such as the HTTP code, verb, JSON, URL and error text. The key indexes
        /// on the first table are added later by EnviarParceiros.
        /// </summary>
        private static void CriarTabela()
        {
            try
            {
                using (var conexaoLocal = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    BaseModel.ExecutaQuery(@"create table if not exists parceiros_sgweb_dados(id int(10) not null auto_increment, cg1_cod int(10) not null default 0
                        , cg1_chave int(10) not null default 0, cg2_cod int(10) not null default 0, cg2_chave int(10) not null default 0, id_sgweb int(10) not null default 0
                        , nome varchar(50) not null default '', fantasia varchar(50) not null default '', telefone varchar(15) not null default ''
                        , email varchar(250) not null default '', tipopessoa varchar(1) not null default 'f', cpf varchar(15) not null default ''
                        , cnpj varchar(20) not null default '', dtnascimento date,  primary key (id)) engine=" + Ini.Engine, conexaoLocal);

                    BaseModel.ExecutaQuery(@"create table if not exists parceiros_sgweb (id int(11) not null auto_increment, operacao int(11) not null default '0', codigo int(10) not null default '0'
                        , mensagem_erro longtext, data_hora_erro datetime default null, http_codigo_retorno int(11) not null default '200', verbo_http_erro varchar(255) not null default ''
                        , json longtext, data_hora_integracao datetime default null, entidade varchar(100) not null default '', possui_erro int(1) not null default '0'
                        , url varchar(255) not null default '', primary key (id)) engine=" + Ini.Engine, conexaoLocal);
                }
            }
            catch (Exception error)
            {
                DBHelper.TrataErroLog(error, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Joins each snapshot row to parceiros_sgweb_dados on all four keys. A row is kept when
        /// nothing matches (id_sgweb is null) or when person type, CPF, CNPJ, name, fantasia, email
        /// or phone differs. The coalesce calls turn missing keys, texts and ids into 0 or '', so
        /// the readers can call GetInt32 and GetString directly. A new partner passes through the
        /// first condition and comes back with id and id_sgweb 0.
        /// </summary>
        private string RetornaQueryRegistrosPendentes(string tabela, bool contato)
        {
            var query = $@"select coalesce(a.cg1_cod,0) as cg1_cod, coalesce(a.cg2_cod,0) as cg2_cod, 
                    coalesce(a.cg1_chave, 0) as cg1_chave, coalesce(a.cg2_chave,0) as cg2_chave, a.tipopessoa, 
                    a.cpf, a.cnpj, coalesce(a.nome, '') as nome, coalesce(a.fantasia, '') as fantasia, 
                    coalesce(a.email, '') as email, coalesce(a.telefone, '') as telefone, 
                    coalesce(a.dtnascimento, '') as dtnascimento, coalesce(b.id, 0) as id, coalesce(b.id_sgweb, 0) as id_sgweb ,
                    a.prioridade, a.msgerro
                    from {tabela} a 
                    left join parceiros_sgweb_dados b on b.cg1_cod = a.cg1_cod and b.cg1_chave = a.cg1_chave 
                    and b.cg2_cod = a.cg2_cod and b.cg2_chave = a.cg2_chave 
                    where b.id_sgweb is null or a.tipopessoa <> b.tipopessoa or a.cpf <> b.cpf or a.cnpj <> b.cnpj 
                    or a.nome <> b.nome or a.fantasia <> b.fantasia or a.email <> b.email or a.telefone <> b.telefone";

            // With contato set, comparisons on the two chave columns are appended as further OR
            // conditions.
            if (contato)
                query += " or a.cg1_chave <> b.cg1_chave or a.cg2_chave <> b.cg2_chave";

            return query;
        }

        /// <summary>
        /// Anti-join: picks stored rows with id_sgweb &gt; 0 whose four keys have no snapshot row,
        /// which shows up as b.id being null. distinct keeps one row per id pair.
        /// </summary>
        private string RetornaRegistrosExcluidos(string tabela)
        {
            return $@"select distinct a.id_sgweb, a.id from parceiros_sgweb_dados a 
                left join {tabela} b on b.cg1_cod = a.cg1_cod and b.cg1_chave = a.cg1_chave 
                and b.cg2_cod = a.cg2_cod and b.cg2_chave = a.cg2_chave where a.id_sgweb > 0 and b.id is null";
        }

        #region Métodos alimentar objeto  
        /// <summary>
        /// Builds this run's snapshot table and returns its generated name. First the source tables
        /// are cleaned. Then rows from the four sources are collected by document into an
        /// intermediate table and grouped, so each CPF/CNPJ pair becomes one row. Finally the
        /// snapshot is filled from those rows, with names, phones and dates joined back from cg1,
        /// cg2, cg1_tel and cg2_tel.
        /// </summary>
        private static string CriarTabelasDados()
        {
            try
            {
                string tabela = DBHelper.RetornaNomeTabelaTemporaria("tabela2");
                using (var con = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // These updates change the source tables themselves. NULL documents become ''
                    // so the <> '' filters and the grouping by cpf and cnpj treat them as empty.
                    // Zero dates become NULL so the ten-year date test later sees no date.
                    BaseModel.ExecutaQuery("update cg1 set cg1_cpf = coalesce(cg1_cpf, ''), cg1_cgc = coalesce(cg1_cgc, '') where (cg1_cpf is null or cg1_cgc is null)", con);
                    BaseModel.ExecutaQuery("update cg2 set cg2_cpf = coalesce(cg2_cpf, ''), cg2_cgc = coalesce(cg2_cgc, '') where (cg2_cpf is null or cg2_cgc is null)", con);
                    BaseModel.ExecutaQuery("UPDATE cg1 SET cg1_data = NULL WHERE cg1_data = '0000-00-00 00:00:00'", con);
                    BaseModel.ExecutaQuery("UPDATE cg2 SET cg2_data = NULL WHERE cg2_data = '0000-00-00 00:00:00'", con);
                    BaseModel.ExecutaQuery("update cg1_tel set cg1_cpf = coalesce(cg1_cpf, ''), cg1tel_cgc = coalesce(cg1tel_cgc, '') where (cg1_cpf is null or cg1tel_cgc is null)", con);
                    BaseModel.ExecutaQuery("update cg2_tel set cg2_cpf = coalesce(cg2_cpf, ''), cg2tel_cgc = coalesce(cg2tel_cgc, '') where (cg2_cpf is null or cg2tel_cgc is null)", con);

                    string primTabela = DBHelper.RetornaNomeTabelaTemporaria("tabela1");
                    // This table has no primary or unique key, so in MySQL the replace into
                    // statements below act as plain inserts and add every row. Duplicates are
                    // removed later by the group by.
                    BaseModel.ExecutaQuery($@"create table {primTabela} (cg1_cod int(10), cg2_cod int(10), cg1_chave int(10), 
                        cg2_chave int(10), tipopessoa varchar(1) not null default 'f', cpf varchar(15) not null default '', 
                        cnpj varchar(20) not null default '',  
                        ativo smallint(1) null default 0,                     
                        index idx1 (cg1_cod), index idx2 (cg2_cod), index idx3 (cg1_chave), index idx4 (cg2_chave), 
                        index idx5 (cg1_cod, cg1_chave, cg2_cod, cg2_chave)) engine=" + Ini.Engine, con);

                    // Client rows take cg1_cod and cg2_cod from cg1, with both chave keys 0, and
                    // ativo is cg1_ativo2 as stored. Rows with neither CPF nor CNPJ are skipped
                    // here and in the three statements that follow.
                    BaseModel.ExecutaQuery($@"replace into {primTabela} select cg1_cod, cg2_cod, 0 cg1_chave, 0 cg2_chave, 
                            cg1_tipopessoa, coalesce(cg1_cpf,'') cpf, coalesce(cg1_cgc, '') cnpj, cg1_ativo2 
                            from cg1 where cg1_cod > 0 and (cg1_cgc <> '' or cg1_cpf <> '') ", con);

                    // Supplier rows carry only cg2_cod. The active flag is inverted: cg2_ativo 0
                    // stores 1, and any other value stores 0.
                    BaseModel.ExecutaQuery($@"replace into {primTabela} select 0 cg1_cod, cg2_cod, 0 cg1_chave, 0 cg2_chave, 
                            cg2_tipopessoa, coalesce(cg2_cpf, '') cpf, coalesce(cg2_cgc, '') cnpj,case when cg2_ativo = 0 then 1 else 0 end
                            from cg2 where cg2_cod > 0 and (cg2_cgc <> '' or cg2_cpf <> '')", con);

                    // Client contact rows carry only cg1_chave and take ativo from the owning cg1
                    // row. The inner join drops contacts with no matching client.
                    BaseModel.ExecutaQuery($@"replace into {primTabela} select 0 cg1_cod, 0 cg2_cod, a.cg1_chave, 0 cg2_chave, 
                            a.cg1tel_tipopessoa, coalesce(a.cg1_cpf, '') cpf, coalesce(a.cg1tel_cgc, '') cnpj, b.cg1_ativo2
                            from cg1_tel a
                            inner join cg1 b on a.cg1_cod = b.cg1_cod
                            where a.cg1_chave > 0 and (a.cg1tel_cgc <> '' or a.cg1_cpf <> '') ", con);

                    // Supplier contact rows likewise carry only cg2_chave and take the owning
                    // supplier's inverted cg2_ativo.
                    BaseModel.ExecutaQuery($@"replace into {primTabela} select 0 cg1_cod, 0 cg2_cod, 0 cg1_chave, a.cg2_chave, 
                            a.cg2tel_tipopessoa, coalesce(a.cg2_cpf, '') cpf, coalesce(a.cg2tel_cgc, '') cnpj,case when b.cg2_ativo = 0 then 1 else 0 end
                            from cg2_tel a
                            inner join cg2 b ON a.cg2_Cod = b.cg2_cod
                            where a.cg2_chave > 0 and (a.cg2tel_cgc <> '' OR a.cg2_cpf <> '')", con);

                    BaseModel.ExecutaQuery($"create table {primTabela}2 like {primTabela}", con);
                    // Grouping by cpf and cnpj merges all sources that share a document into one
                    // row, keeping the highest value of each key. For example, client 5 and
                    // contact 9 with the same CPF become cg1_cod 5 and cg1_chave 9, so the row
                    // counts as both client and contact. tipopessoa and ativo are not aggregated.
                    BaseModel.ExecutaQuery($@"insert into {primTabela}2 select max(cg1_cod) cg1_cod, max(cg2_cod) cg2_cod, 
                            max(cg1_chave) cg1_chave, max(cg2_chave) cg2_chave, tipopessoa, cpf, cnpj, ativo
                            from {primTabela} group by cpf, cnpj", con);
                    BaseModel.ExecutaQuery($"drop table if exists {primTabela}", con);

                    // The merged table is now the source; the ungrouped table was dropped just
                    // above.
                    primTabela += "2";

                    BaseModel.ExecutaQuery($@"create table if not exists {tabela} (id int(10) not null auto_increment, cg1_cod int(10) not null default 0, 
                        cg1_chave int(10) not null default 0, cg2_cod int(10) not null default 0, cg2_chave int(10) not null default 0, 
                        nome varchar(50) not null default '', fantasia varchar(50) not null default '', telefone varchar(15) not null default '', 
                        email varchar(250) not null default '', tipopessoa varchar(1) not null default 'f', cpf varchar(15) not null default '', 
                        cnpj varchar(20) not null default '', dtnascimento date, ativo smallint(1) null default 0, 
                        primary key (id), index idx1 (cg1_cod), 
                        index idx2 (cg1_chave), index idx3 (cg2_cod), index idx4 (cg2_chave), 
                        index idx5 (cg1_cod, cg1_chave, cg2_cod, cg2_chave)) engine=" + Ini.Engine, con);

                    // Fills the snapshot from the merged rows, joining back to each source through
                    // its non-zero key. The name falls back from client to supplier to either
                    // contact name, the phone falls back the same way, and email is always ''. A
                    // date from cg1_data, cg2_data or cg1_dtnasc becomes the birth date only when
                    // it is more than ten years old: a date two years back gives NULL, one thirty
                    // years back is kept.
                    BaseModel.ExecutaQuery($@"replace into {tabela} (cg1_cod, cg2_cod, cg1_chave, cg2_chave, tipopessoa, cpf, cnpj, nome, fantasia, email, telefone, dtnascimento, ativo) 
                        select coalesce(b.cg1_cod, 0) cg1_cod, coalesce(c.cg2_cod, 0) cg2_cod, 
                        coalesce(d.cg1_chave, 0) cg1_chave, coalesce(e.cg2_chave, 0) cg2_chave, a.tipopessoa, 
                        a.cpf, a.cnpj, coalesce(b.cg1_nome, c.cg2_nome, d.cg1_contato, e.cg2_contato, '') as nome, 
                        coalesce(b.cg1_fantasia, c.cg2_fantasia, '') as fantasia, '' as email, 
                        coalesce(b.cg1_fone, c.cg2_fone, d.cg1_fone, e.cg2_fone, '') as telefone, 
                        coalesce(if(date_add(now(), interval -10 year) <= b.cg1_data, null ,date(b.cg1_data)), 
                        if(date_add(now(), interval -10 year) <= c.cg2_data, null ,date(c.cg2_data)), 
                        if(date_add(now(), interval -10 year) <= d.cg1_dtnasc, null ,date(d.cg1_dtnasc)), null) as dtnascimento,
                        ativo 
                        from {primTabela} a 
                        left join cg1 b on b.cg1_cod = a.cg1_cod and b.cg1_cod > 0
                        left join cg2 c on c.cg2_cod = a.cg2_cod and c.cg2_cod > 0 
                        left join cg1_tel d on d.cg1_chave = a.cg1_chave and d.cg1_chave > 0 
                        left join cg2_tel e on e.cg2_chave = a.cg2_chave and e.cg2_chave > 0
                        order by a.cpf, a.cnpj", con);

                    // Names are cut to 40 characters, and an empty fantasia takes the name, so
                    // fantasia is empty only when nome is too.
                    BaseModel.ExecutaQuery($"update {tabela} set nome = left(nome, 40) where length(nome) > 40");
                    BaseModel.ExecutaQuery($"update {tabela} set fantasia = nome where fantasia = ''");

                    // Only the merged table is dropped here; the snapshot stays until the end of
                    // EnviarParceiros.
                    BaseModel.ExecutaQuery($"drop table if exists {primTabela}", con);
                }
                return tabela;
            }
            catch (Exception error)
            {
                DBHelper.TrataErroLog(error, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        #endregion
    }
}
