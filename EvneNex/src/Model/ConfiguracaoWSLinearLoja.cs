using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Text;
using EvneNex.DB;

namespace EvneNex.Model
{
    public class ConfiguracaoWSLinearLoja : BaseModel
    {
        #region Atributos e variáveis

        public Int32 loja { get; set; }
        public String RX { get; set; }

        /// <summary>
        /// Static, so it is created once on the first call to CarregarConfiguracaoWSLinearLoja and
        /// then kept by every instance and every later call.
        /// </summary>
        private static ArquivoIni INIFile;
        #endregion
        #region Construtores
        /// <summary>
        /// The base class uses this table name, the auto-increment flag and the id column name when
        /// it saves, so they must be set before Gravar runs.
        /// </summary>
        public ConfiguracaoWSLinearLoja()
        {
            this.NomeTabela = "wslinear_configuracoes_lojas";
            base.IdAutoIncrement = true;
            this.NomeCampoId = "id";
        }
        #endregion
        #region Salvar

        /// <summary>
        /// Passes null as the ping time, so callers without one share the same save path.
        /// </summary>
        public bool Gravar()
        {
            try
            {
                return Gravar(null);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public bool Gravar(DateTime? dataHoraUltimoPing)
        {
            try
            {
                // The three values go into the inherited campos collection that the base Salvar
                // reads; the type strings name how each value is treated.
                campos.Add(new Campo("id", this.Id, "Integer"));
                campos.Add(new Campo("loja", this.loja, "Integer"));
                campos.Add(new Campo("RX", this.RX, "String"));

                // The save is keyed by the filter "id = " plus the current Id, so Id 7 gives "id =
                // 7". The method reports success only when Salvar returns a count above 0.
                return this.Salvar(this, "id = " + this.Id, false, false) > 0;
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion

        #region RetornarConfiguracao

        public String RetornarConfiguracao(tipoParametroConfiguracaoLoja tipoParametro)
        {
            try
            {
                return "";
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion

        #region CarregarConfiguracaoWSLinearLoja

        public List<ConfiguracaoWSLinearLoja> CarregarConfiguracaoWSLinearLoja()
        {
            try
            {
                // A missing table gives null rather than an empty list, so callers must check for
                // null.
                if(!TabelaExiste(this.NomeTabela)) { return null; }
                List<ConfiguracaoWSLinearLoja> configWSLojas = new List<ConfiguracaoWSLinearLoja>();

                List<Empresa> configLojas = Empresa.Todos(0);
                // A null company list also ends the load with null, before any row is inserted or
                // read.
                if(configLojas == null) return null;
                string sql = "";

                /* Verificações se existe configurações */
                if(INIFile == null)
                {
                    INIFile = new ArquivoIni(String.Format(@"{0}velrivel.ini", clsGeralBM.RetornaDiretorioBaseINI()));
                }
                foreach(Empresa configLoja in configLojas)
                {
                    // Looks up the id column of this table for the company's store code and treats
                    // 0 as "no row yet". Only then is a row created, so stores that already have a
                    // row keep their RX value.
                    if(Convert.ToInt32(DBHelper.LerNome(this.NomeTabela, "loja = " + configLoja.Emp_Codigo, "id", "N")) == 0)
                    {
                        // The store code is converted to Int32 here; Inserir fills in the default
                        // RX path because none is passed.
                        Inserir(Convert.ToInt32(configLoja.Emp_Codigo));
                    }
                }
                /* Fim da verificação */
                sql = String.Format("select * from {0} order by loja asc", this.NomeTabela);

                // The connection and the reader are disposed by the using blocks even when reading
                // a row throws.
                using (IDbConnection conexaoSL = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(sql, conexaoSL))
                    {
                        while (reader.Read())
                        {
                            // Each row read becomes a new object appended to the list, so the list
                            // keeps the store-code order of the query.
                            Salvar(configWSLojas, reader);
                        }
                    }
                }

                return configWSLojas;
            }
            catch (Exception ex)
            {
                // The error is logged with this method's name and then rethrown, so callers still
                // see the exception.
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Reads the id, loja and RX columns by name from the current reader row into a fresh
        /// object. It passes that object to the inherited Salvar overload with true, then adds it
        /// to the caller's list.
        /// </summary>
        private static void Salvar(List<ConfiguracaoWSLinearLoja> configWSLojas, IDataReader reader)
        {
            try
            {
                ConfiguracaoWSLinearLoja configWSLoja = new ConfiguracaoWSLinearLoja();
                configWSLoja.Id = reader.GetInt32(reader.GetOrdinal("id"));
                configWSLoja.loja = reader.GetInt32(reader.GetOrdinal("loja"));
                configWSLoja.RX = reader.GetString(reader.GetOrdinal("RX"));
                configWSLoja.Salvar(configWSLoja, true);

                configWSLojas.Add(configWSLoja);
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        #endregion
        #region Inserir

        /// <summary>
        /// An empty or null caminhoRX is replaced by the path Util.GetPathPastaRXINI gives for the
        /// store. The values go into a new instance, so this instance's fields stay as they were.
        /// With the default numID of 0, the Id saved is 0, and the result is whatever Gravar
        /// returns.
        /// </summary>
        public bool Inserir(Int32 loja, String caminhoRX = "", long numID = 0)
        {
            try
            {
                if (String.IsNullOrEmpty(caminhoRX))
                {
                    caminhoRX = Util.GetPathPastaRXINI(loja);
                }

                ConfiguracaoWSLinearLoja configWSLoja = new ConfiguracaoWSLinearLoja();
                configWSLoja.Id = numID;
                configWSLoja.loja = loja;
                configWSLoja.RX = caminhoRX;
                return configWSLoja.Gravar();
            }
            catch (Exception)
            {
                throw;
            }
        }

        #endregion
    }
}
