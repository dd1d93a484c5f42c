using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using System.Windows.Forms;
using DorveTo.Model.AtualizacaoAutomatica;
using EvneNex.DB;
using EvneNex.Model;

namespace DorveTo.Entities.AtualizacaoAutomatica.ZenbeZo
{
    /// <summary>
    /// Classe contém os campos da tabela com as informações da última versão do PDV Linear na base de dados.
    /// </summary>
    public class ZenbeZoVersao : BaseModel
    {
        #region Método e variáveis estáticas de alteração automática

        /// <summary>
        /// Nome do executável da atualização automática
        /// </summary>
        public static readonly string nomeArquivo = "UPTPDV_Completo.exe";

        /// <summary>
        /// Random para a geração do número com a versão do PDV Linear
        /// </summary>
        public static Random random = new Random();

        #endregion


        #region Propriedades e membros

        /// <summary>
        /// Campo que armazena o arquivo de atualização do PDV Linear do caixa na base de dados.
        /// </summary>
        public byte[] ArquivoAtualizacao { get; set; }

        /// <summary>
        /// Campo que o tamanho do arquivo de atualização automática do PDV Linear do caixa.
        /// </summary>
        public uint tamanhoArquivo { get; set; }

        /// <summary>
        /// Classe com as informações (horário, enumerado com opcode e número randômico) sobre a última versão do PDV Linear na base de dados.
        /// </summary>
        public VersaoApp Versao { get; set; }
        #endregion

        #region Construtor
        /// <summary>
        /// Construtor padrão da classe.
        /// </summary>
        public ZenbeZoVersao()
        {
            NomeTabela = "versao_zenbezo";
            NomeCampoId = "id";
            IdAutoIncrement = true;
        }
        #endregion

        /// <summary>
        /// Faz buscar na tabela de versão o último registro em ordem decrescente.
        /// </summary>
        public static ZenbeZoVersao RetornarUltimaVersao(string campos_ = "*")
        {
            try
            {
                List<ZenbeZoVersao> lVersao = ZenbeZoVersao.LocalizarPorQuery("SELECT " + campos_ + " FROM versao_zenbezo order by id desc limit 1");
                if (lVersao != null && lVersao.Count == 0)
                    return new ZenbeZoVersao();

                return lVersao[0];
            }
            catch (Exception)
            {
                throw;
            }

        }

        /// <summary>
        /// Lista as versões do ZenbeZo disponíveis em banco.
        /// </summary>
        public static List<ZenbeZoVersao> RetornarVersao(int limit = 0)
        {
            try
            {
                string query = "SELECT * FROM versao_zenbezo order by id desc";
                if (limit > 0)
                    query += " limit " + limit;

                List<ZenbeZoVersao> lVersao = ZenbeZoVersao.LocalizarPorQuery(query);
                if (lVersao != null && lVersao.Count == 0)
                    return new List<ZenbeZoVersao>();

                return lVersao;
            }
            catch (Exception)
            {
                throw;
            }

        }

        public static List<ZenbeZoVersao> LocalizarPorQuery(string query)
        {            
            List<ZenbeZoVersao> lReturn = new List<ZenbeZoVersao>();
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.Linear))
                {
                    using (var reader = DBHelper.RecuperaReader(query, conexao))
                    {
                        lReturn = ConstruirZenbeZoVersao(reader);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            return lReturn;
        }

        /// <summary>
        /// Converte informações que estão na reader para uma lista de PDVs
        /// </summary>
        private static List<ZenbeZoVersao> ConstruirZenbeZoVersao(IDataReader reader)
        {
            string cod_Versao;
            List<ZenbeZoVersao> lZenbeZo = new List<ZenbeZoVersao>();
            try
            {
                while (reader.Read())
                {
                    ZenbeZoVersao zenbeZo = new ZenbeZoVersao();
                    VersaoApp versao = new VersaoApp();
                    var numBytes = Convert.ToUInt32(reader.GetInt32(reader.GetOrdinal("arquivo_tamanho")));

                    byte[] arquivo;
                    try
                    {
                        arquivo = new byte[numBytes];
                        reader.GetBytes(reader.GetOrdinal("arquivo"), 0, arquivo, 0, (int)numBytes);
                        zenbeZo.ArquivoAtualizacao = arquivo;
                        zenbeZo.tamanhoArquivo = numBytes;
                    }
                    catch (Exception)
                    {
                        arquivo = null;
                        numBytes = 0;
                    }


                    cod_Versao = reader.GetString(reader.GetOrdinal("codigo_versao"));
                    if (!string.IsNullOrEmpty(cod_Versao))
                    {
                        zenbeZo.Versao = DorveTo.Model.AtualizacaoAutomatica.VersaoApp.Criar(cod_Versao);
                    }

                    zenbeZo.AlimentaValoresCorrentes(reader);
                    lZenbeZo.Add(zenbeZo);
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
            }
            return lZenbeZo;
        }
    }

    /// <summary>
    /// downgrade de versao
    /// 
    /// Classe que permite salvar uma versão de downgrade do pdv, no qual é salvo a versão atual e a versão de antes, sendo possivel
    /// que o pdv verifique se existe alguma versão de downgrade para ele.
    /// 
    /// </summary>
    [DataContract]
    public class ZenbeZoVersaoDowngrade : BaseModel
    {
        #region Membros

        /// <summary>
        /// versão atual do pdv
        /// </summary>
        [DataMember(Name = "versao_atual")]
        public VersaoApp VersaoAtual { get; set; }

        /// <summary>
        /// versao depois do downgrade
        /// </summary>
        [DataMember(Name = "versao_downgrade")]
        public VersaoApp VersaoDowngrade { get; set; }

        /// <summary>
        /// data e hora do log
        /// </summary>
        [DataMember(Name = "datahoralog")]
        public DateTime DataHoraLog { get; set; }

        /// <summary>
        /// pk filial
        /// </summary>
        [DataMember(Name = "filial")]
        public int Filial { get; set; }

        [DataMember(Name = "arquivo")]
        public byte[] Arquivo { get; set; }

        [DataMember(Name = "tamanho_arquivo")]
        public long TamanhoArquivo { get; set; }


        #endregion

        #region Construtor
        /// <summary>
        /// Construtor padrão da classe.
        /// </summary>
        public ZenbeZoVersaoDowngrade()
        {
            NomeTabela = "versao_zenbezo_dnw";
            NomeCampoId = "id";
            IdAutoIncrement = true;
        }
        #endregion


        public bool Gravar()
        {            
            if (!EvneNex.Repositorio.Ini.LinearCloud)
            {
                ExecutaQuery(@"SET GLOBAL max_allowed_packet=1024*1024*1024;");
            }
            var map = new EvneNex.Data.Map();
            map.Add("id", 0, EvneNex.Data.Map.TipoDadoX.Inteiro, EvneNex.Data.Map.TipoKeyX.PrimaryKey);
            map.Add("versao_atual", VersaoAtual.ToString(), EvneNex.Data.Map.TipoDadoX.VarChar, EvneNex.Data.Map.TipoKeyX.Normal);
            map.Add("versao_downgrade", VersaoDowngrade.ToString(), EvneNex.Data.Map.TipoDadoX.VarChar, EvneNex.Data.Map.TipoKeyX.Normal);
            map.Add("datahoralog", DataHoraLog, EvneNex.Data.Map.TipoDadoX.DateTime, EvneNex.Data.Map.TipoKeyX.Normal);
            map.Add("filial", Filial, EvneNex.Data.Map.TipoDadoX.VarChar, EvneNex.Data.Map.TipoKeyX.Normal);
            map.Add("arquivo", Arquivo, EvneNex.Data.Map.TipoDadoX.Blob, EvneNex.Data.Map.TipoKeyX.Normal);
            var dbRetorno = map.Salvar(NomeTabela);
            Id = dbRetorno.LastId;
            return Id > 0;
        }

        /// <summary>
        /// Retorna último Id incrementado na tabela versao_zenbezo_dnw
        /// </summary>
        private long RetornaUltID()
        {
            try
            {
                long maxid = 0;
                string str_query = "select max(id) as maxid from versao_zenbezo_dnw"; //procura o último ID da tabela
                DataRow drMax = null;

                DataTable dtLastId = ExecutaQueryDT(str_query);

                if (dtLastId != null && dtLastId.Rows.Count != 0)
                {
                    foreach (DataRow row in dtLastId.Rows)
                    {
                        drMax = row;
                    }
                    maxid = Convert.ToInt64(drMax["maxid"]);
                }
                if (dtLastId != null)
                    dtLastId.Dispose();

                return maxid;
            }
            catch (Exception)
            {
                return 0;
            }
        }

        /// <summary>
        /// Faz buscar na tabela de versão o último registro em ordem decrescente.
        /// </summary>
        public static ZenbeZoVersaoDowngrade RetornarUltimaVersaoDonwgrade(string filtro_, string campos_ = "*")
        {
            try
            {
                List<ZenbeZoVersaoDowngrade> lVersao = ZenbeZoVersaoDowngrade.LocalizarPorQuery(@"SELECT " + campos_ + @" FROM versao_zenbezo_dnw 
                                 where 1 = 1 and " + filtro_ + @" 
                                 order by id desc limit 1");
                if (lVersao != null && lVersao.Count == 0)
                    return new ZenbeZoVersaoDowngrade();

                return lVersao.FirstOrDefault();
            }
            catch (Exception)
            {
                throw;
            }
        }


        public static List<ZenbeZoVersaoDowngrade> LocalizarPorQuery(string query)
        {
            List<ZenbeZoVersaoDowngrade> lReturn = new List<ZenbeZoVersaoDowngrade>();
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.Linear))
                {
                    using (var reader = DBHelper.RecuperaReader(query, conexao))
                    {
                        lReturn = ConstruirZenbeZoVersaoDowngrade(reader);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            return lReturn;
        }


        /// <summary>
        /// Converte informações que estão na reader para uma lista de PDVs
        /// </summary>
        private static List<ZenbeZoVersaoDowngrade> ConstruirZenbeZoVersaoDowngrade(IDataReader reader)
        {
            string cod_Versao;
            List<ZenbeZoVersaoDowngrade> lZenbeZo = new List<ZenbeZoVersaoDowngrade>();

            while (reader.Read())
            {
                ZenbeZoVersaoDowngrade zenbeZo = new ZenbeZoVersaoDowngrade();
                DorveTo.Model.AtualizacaoAutomatica.VersaoApp versao = new VersaoApp();
                byte[] arquivo = null;

                try
                {
                    cod_Versao = reader.GetString(reader.GetOrdinal("versao_atual"));
                    if (!string.IsNullOrEmpty(cod_Versao))
                    {
                        zenbeZo.VersaoAtual = DorveTo.Model.AtualizacaoAutomatica.VersaoApp.Criar(cod_Versao);
                    }

                    cod_Versao = reader.GetString(reader.GetOrdinal("versao_downgrade"));
                    if (!string.IsNullOrEmpty(cod_Versao))
                    {
                        zenbeZo.VersaoDowngrade = DorveTo.Model.AtualizacaoAutomatica.VersaoApp.Criar(cod_Versao);
                    }

                    zenbeZo.DataHoraLog = reader.GetDateTime(reader.GetOrdinal("datahoralog"));
                    zenbeZo.Filial = reader.GetInt16(reader.GetOrdinal("filial"));
                    zenbeZo.Id = reader.GetInt32(reader.GetOrdinal("id"));
                }
                catch (Exception)
                {
                }


                try
                {
                    arquivo = new byte[reader.GetBytes(reader.GetOrdinal("arquivo"), 0, null, 0, int.MaxValue)];
                    reader.GetBytes(reader.GetOrdinal("arquivo"), 0, arquivo, 0, arquivo.Length);
                    zenbeZo.Arquivo = arquivo;
                }
                catch (Exception)
                {
                    arquivo = null;
                }
                zenbeZo.AlimentaValoresCorrentes(reader);
                lZenbeZo.Add(zenbeZo);
            }
            return lZenbeZo;
        }



    }
}
