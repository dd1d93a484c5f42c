using MySql.Data.MySqlClient;
using EvneNex.Data;
using EvneNex.DB;
using EvneNex.Interface;
using EvneNex.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;

namespace EvneNex.Controller
{
    /// <summary>
    /// Classe contendo metodos de acesso ao banco de dados
    /// </summary>
    public class DBHelperController : IDBHelperController
    {
        object _linearUtil;

        private static DateTime _dataUltimaAtualizacaoSchema
        {
            get;
            set;
        }

        /// <summary>
        /// Método que busca o próximo código disponível para uma determinada coluna em uma tabela.
        /// </summary>
        /// <param name="tabela">Nome da tabela a ser buscado o próximo.</param>
        /// <param name="campo">Campo referente ao código a ser buscado</param>
        /// <param name="criterioQuery">Critério adicional para a pesquisa</param>
        /// <returns></returns>
        public long ProximoCodigo(string tabela, string campo, string criterioQuery = null)
        {
            long nCodigo = 0;
            try
            {
                var sQuery = new StringBuilder("select coalesce(max(" + campo + "),0) codigo from " + tabela + " ");
                if (!string.IsNullOrEmpty(criterioQuery))
                    sQuery.Append("where " + criterioQuery + " ");

                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(sQuery.ToString(), conexao))
                    {
                        if (reader.Read() && !reader.IsDBNull(reader.GetOrdinal("codigo")))
                            nCodigo = Convert.ToInt64(reader.GetValue(reader.GetOrdinal("codigo"))) + 1;
                    }
                }
            }
            catch (Exception)
            {

                throw;
            }
            return nCodigo;
        }

        /// <summary>
        /// Retorna o campo desejado de acordo com o critério informado.
        /// </summary>
        /// <param name="sNomeTabela">Tabela a ser consultada.</param>
        /// <param name="sCriterio">Critérios de pesquisa sem a palavra where.</param>        
        /// <param name="sCampoRetorno">Nome da coluna a ser retornada.</param>
        /// <param name="sTipo">Tipo do campo a ser retornado. (C-Caractere, N-Inteiro, D-Data, ~$-Monetário, 0-Raw)</param>
        /// <param name="sApelido">Apelido da tabela no comando SQL caso seja necessário.</param>        
        /// <param name="sOrdem">Comando Order by caso seja necessário</param>
        ///<param name="conexao_"></param>
        /// <returns></returns>
        public string LerNome(string sNomeTabela, string sCriterio, string sCampoRetorno, string sTipo = "C", string sApelido = "", string sOrdem = "", IDbConnection conexao_ = null)
        {
            return DBHelper.LerNome(sNomeTabela, sCriterio, sCampoRetorno, sTipo, sApelido, sOrdem, conexao_);
        }

        /// <summary>
        /// Recupera a quantidade de registro para a tabela informada no parâmetro.
        /// </summary>
        /// <param name="tabela_">Nome da tabela</param>
        /// <param name="criterio_">Critério de busca(sql where)</param>
        /// <param name="conexao_">Conexão com banco de dados(opcional)</param>
        /// <returns></returns>
        public long RecuperaQuantidadeRegistroTabela(string tabela_, string criterio_, IDbConnection conexao_)
        {
            IDbConnection conexao = conexao_;
            if (conexao_ == null || conexao.State != ConnectionState.Open)
                conexao = ConexaoBD(BancoConexao.velrivel);

            var retorno = DBHelper.RecuperaQuantidadeRegistroTabela(tabela_, conexao, criterio_);
            if (conexao_ == null)
                FecharConexao(ref conexao);
            return retorno;
        }

        /// <summary>
        /// Recupera a conexão com banco de dados
        /// </summary>
        /// <param name="bancoConexao_">Nome do banco a se conectar</param>
        /// <returns></returns>
        public IDbConnection ConexaoBD(BancoConexao bancoConexao_ = BancoConexao.velrivel)
        {
            return DBHelper.ConexaoBD(bancoConexao_);
        }

        /// <summary>
        /// Fecha a conexão com o banco de dados
        /// </summary>
        /// <param name="conexao"></param>
        public void FecharConexao(ref IDbConnection conexao)
        {
            if (conexao == null)
                return;

            if (conexao.State != ConnectionState.Closed)
                conexao.Close();

            conexao.Dispose();
            conexao = null;
            return;
        }

        /// <summary>
        /// Recupera um reader com base em uma query
        /// </summary>
        /// <param name="query_">Query para recuperar o reader</param>
        /// <param name="conexao_">Conexão com o banco de dados(Opcional)</param>
        /// <param name="timeOut_">TimeOut(Opcional)</param>
        /// <returns></returns>
        public IDataReader RecuperaReader(string query_, IDbConnection conexao_, int timeOut_ = -1)
        {
            return DBHelper.RecuperaReader(query_, conexao_, timeOut_);
        }

        /// <summary>
        /// Recupera o valor de um campo específico no IdataReader
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="nomeCampo"></param>
        /// <returns></returns>
        public dynamic RecuperaCampoReader(IDataReader reader, string nomeCampo)
        {
            return DBHelper.RecuperaCampoReader(reader, nomeCampo);
        }

        /// <summary>
        /// Recupera se o reader possui dados
        /// </summary>
        /// <returns></returns>
        public bool HasRow(IDataReader reader)
        {
            return DBHelper.HasRow(reader);
        }

        /// <summary>
        /// Recupera valor parametro dentro do banco de dados
        /// </summary>
        /// <param name="c_chave">Chave do parametro</param>
        /// <param name="Zero">Zero</param>
        /// <param name="nEmpresa">Número da empresa</param>
        /// <returns></returns>
        public string LerParametro(string c_chave, bool Zero = false, int nEmpresa = 9999)
        {
            return DBHelper.LerParametro(c_chave, Zero, nEmpresa);
        }

        /// <summary>
        /// Executa uma instrução SQL(INSERT, UPDATE, DELETE) dentro do banco de dados
        /// </summary>
        /// <param name="query_">Instrução SQL a ser executada</param>
        /// <param name="conexao_">Conexão com o banco de dados(Opcional)</param>
        /// <param name="retornaErroExecucao_">Retorna mensagem de erro na execução da instrução SQL</param>
        /// <param name="timeOut_">TimeOut(Opcional)</param>
        /// <returns></returns>
        public hExecucao ExecutaInstrucaoSQL(string query_, IDbConnection conexao_ = null, bool retornaErroExecucao_ = false, int timeOut_ = -1)
        {
            IDbConnection conexao = conexao_;
            if (conexao_ == null || conexao.State != ConnectionState.Open)
                conexao = ConexaoBD(BancoConexao.velrivel);

            var retorno = DBHelper.ExecutaInstrucaoSQL(query_, conexao, retornaErroExecucao_, timeOut_);
            if (conexao_ == null)
                FecharConexao(ref conexao);

            return retorno;
        }

        /// <summary>
        /// Recupera o schema da tabela passada no parametro
        /// </summary>
        /// <param name="tabela">Nome da tabela</param>
        /// <param name="bancoConexao">enum do banco(Opcional)</param>
        /// <returns></returns>
        public List<MSchemaBanco> RecuperaShemaTabela(string tabela, BancoConexao bancoConexao = BancoConexao.velrivel)
        {
            if (_dataUltimaAtualizacaoSchema.Date != DateTime.Now.Date)
                MSchemaBanco.ListaShema.Clear();

            var nomeBanco = DBHelper.RecuperaNomeBanco(bancoConexao);
            List<MSchemaBanco> lista = MSchemaBanco.ListaShema.Where(p => p.Table_Name == tabela && p.Table_Schema == nomeBanco).ToList();
            if (lista == null || !lista.Any())
            {
                var query = $@"select column_name,data_type,extra
                  ,ordinal_position,table_name,is_nullable,column_default,column_key
                  from information_schema.columns 
                  where table_name = '{TrataCaracteresEspeciaisBD(tabela ?? string.Empty)}' 
                  and table_schema = '{nomeBanco}'";
                try
                {
                    using (IDbConnection conexao = ConexaoBD(bancoConexao))
                    using (IDataReader reader = RecuperaReader(query, conexao))
                    {
                        while (reader.Read())
                        {
                            MSchemaBanco schemaBanco = new MSchemaBanco
                            {
                                Column_Name = RecuperaCampoReader(reader, "column_name"),
                                Data_Type = RecuperaCampoReader(reader, "data_type"),
                                Table_Name = RecuperaCampoReader(reader, "table_name"),
                                Is_Nullable = RecuperaCampoReader(reader, "is_nullable") == "YES",
                                Column_Default = RecuperaCampoReader(reader, "column_default"),
                                Column_Key = RecuperaCampoReader(reader, "column_key"),
                                Extra = RecuperaCampoReader(reader, "extra"),
                                Table_Schema = nomeBanco
                            };

                            schemaBanco.Table_Name = schemaBanco.Table_Name.ToLower();
                            schemaBanco.Column_Name = schemaBanco.Column_Name.ToLower();
                            schemaBanco.Column_Key = schemaBanco.Column_Key.ToLower();
                            schemaBanco.Extra = schemaBanco.Extra.ToLower();
                            lista.Add(schemaBanco);
                        }
                    }
                    if (lista != null)
                        MSchemaBanco.ListaShema.AddRange(lista);


                    _dataUltimaAtualizacaoSchema = DateTime.Now;
                }
                catch
                {
                    throw;
                }
            }

            return lista;
        }

        /// <summary>
        /// Instancia o componnete LinearUtil do VelriVel para execução de querys no banco de dados do Beltaro
        /// </summary>
        /// <returns>Retorna objeto(late bind) da classe do beltaro LinearUtil</returns>
        public object InstanciaLinearUtil()
        {
            try
            {
                if (_linearUtil == null)
                {
                    //Set da variável de Global para apontar para o repositório
                    dynamic objGlobal = Microsoft.VisualBasic.Interaction.CreateObject("LinearInfra.mGlobal");
                    objGlobal.NomeVariavel = Repositorio.Ini.AppPath;

                    _linearUtil = Microsoft.VisualBasic.Interaction.CreateObject("LinearUtil.clsUtil");
                    ((dynamic)_linearUtil).AbrirConexaoExterna(objGlobal);
                }
            }
            catch
            {
                throw new Exception("Arquivos do VelriVel (LinearUtil.dll ou LinearInfra.dll) estão incompatíveis com a solução.");
            }

            return _linearUtil;
        }

        /// <summary>
        /// Fecha as conexões e instanciação do objeto late(beltaro)
        /// </summary>
        public void FinalizaLinearUtil()
        {
            _linearUtil = null;
        }

        /// <summary>
        /// Recupera tabela parametro
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="codigoEmpresa">Código da empresa(Parametro regional pode haver registro duplicado
        ///para este caso precisa informar o código da empresa para filtrar os dados)</param>
        /// <returns></returns>
        /// <param name="chave">Chave do parametro</param>
        public T RecuperaParametro<T>(string chave, int codigoEmpresa = -1)
        {
            string valor = "";
            try
            {
                var query = new StringBuilder($"select pr_valor from parametro where pr_chave = '{TrataCaracteresEspeciaisBD(chave ?? string.Empty)}' ");
                if (codigoEmpresa != -1)
                    query.Append(string.Format(" and empresa = {0} ", codigoEmpresa));
                else
                    query.Append(" and controle = 0 ");
                query.Append("limit 1");
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (var reader = (MySqlDataReader)DBHelper.RecuperaReader(query.ToString(), conexao))
                {
                    if (reader.HasRows)
                    {
                        if (reader.Read())
                        {
                            valor = reader.GetString(reader.GetOrdinal("pr_valor"));
                        }
                    }
                }
                if (string.IsNullOrWhiteSpace(valor) && typeof(T).Name != "String")
                    valor = "0";
            }
            catch (Exception ex)
            {
                this.TrataErroLog(ex, MethodInfo.GetCurrentMethod());
                throw;
            }
            return (T)Convert.ChangeType(valor, typeof(T));
        }

        /// <summary>
        /// Faz o tratamento de caracteres para os caracteres especiais (', \)
        /// </summary>
        /// <param name="texto">texto que será modificado </param>
        /// <returns>string</returns>
        public string TrataCaracteresEspeciaisBD(string texto)
        {
            return DBHelper.TrataCaracteresEspeciaisBD(texto);
        }

        /// <summary>
        /// Registra a exceção de um método na tabela de erroslog.
        /// </summary>
        /// <param name="ex_">Objeto ocorrido na rotina.</param>
        /// <param name="metodo_">Método que o erro ocorreu.</param>
        /// <param name="observacoes_">Alguma observação para o desenvolvedor.</param>
        public void TrataErroLog(Exception ex_, MethodBase metodo_, string observacoes_ = null)
        {
            DBHelper.TrataErroLog(ex_, metodo_, observacoes_);
        }

        /// <summary>
        /// Método que valida se a conexão está recebendo comandos da aplicação,
        /// se as conexões são realizadas no banco mysql correto, verifica se o servidor
        /// está on-line.
        /// </summary>
        /// <returns>True se a conexão está ok e false se não foi possível realizar a conexão.</returns>
        public bool TestarConexaoBancoDados()
        {
            return DBHelper.TestarConexaoBancoDados();
        }

        /// <summary>
        /// Retorna o hash do arquivo passado no parametro
        /// </summary>
        /// <param name="diretorioArquivo">Contém o diretório do arquivo do qual será gerado o hash SHA256</param>
        /// <returns></returns>
        public string RecuperaHashSHA256Arquivo(string diretorioArquivo)
        {
            try
            {
                using (FileStream fsCheckSum = System.IO.File.OpenRead(diretorioArquivo))
                    return RecuperaHashSHA256(fsCheckSum);
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Retorna a hash do stream passado como parametro
        /// </summary>
        /// <param name="inputStream">Stream do qual será gerado o hash SHA256</param>
        /// <returns></returns>
        private string RecuperaHashSHA256(Stream inputStream)
        {
            using (SHA256 hashSha256 = SHA256.Create())
                return BitConverter.ToString(hashSha256.ComputeHash(inputStream)).Replace("-", string.Empty).ToLower();
        }
    }
}
