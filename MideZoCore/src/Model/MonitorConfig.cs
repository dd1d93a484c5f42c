/*
 * Keeps the monitor's configuration row in table help_gman of the velrivel database, selected by
 * the customer_id that DBHelper.RecuperaCnpj returns or by an explicit id. The constructor and
 * Conectado fill the properties from that row. The other instance methods each write a few columns
 * back through UPDATE statements built as text. Every one of those statements ends with the same
 * customer filter and also rewrites customer_id with that same value. Permissions and
 * service_environment are stored encrypted, and they are decrypted on each check, where single
 * characters of the plain text act as flags. Most methods log any exception through
 * DBHelper.TrataErroLog and rethrow it.
 */
using System;
using System.Linq;
using System.Runtime.Serialization;
using System.Data;
using LinearMonitorCommons.Model;
using EvneNex.DB;
using System.Reflection;
using System.Text;
using MideZo.Core.Model.Health;
using Helper = LinearMonitorCommons.Helper;

namespace MideZo.Core.Model
{
    [DataContract()]
    public class MonitorConfig
    {
        [DataMember(Name = "token")]
        public string Token { get; set; }

        /// <summary>
        /// DataContractSerializer writes this field directly under the name server_key_encrypt, so
        /// a deserialized key keeps any dots that the ServerKey setter would remove.
        /// </summary>
        [DataMember(Name = "server_key_encrypt")]
        private string _ServerKey;
        /// <summary>
        /// Every assignment strips all dots, so A.B.C becomes ABC. A null value makes Replace throw
        /// NullReferenceException.
        /// </summary>
        public string ServerKey
        {
            get
            {
                return _ServerKey;
            }
            set
            {
                _ServerKey = value.Replace(".","");
            }            
        }

        [DataMember(Name = "active")]
        public bool Active { get; set; }
        /// <summary>
        /// Running, Enabled, ServerkeyType, the health-check fields, Version and Versao carry no
        /// DataMember, so only the row load fills them and serialization leaves them out.
        /// </summary>
        public bool Running { get; set; }
        public bool Enabled { get; set; }
        [DataMember(Name = "permissions")]
        public string Permissions { get; set; }

        private string _version;

        [DataMember(Name = "service_environment")]
        public string ServiceEnvironment { get; set; }

        public int ServerkeyType { get; set; }
        public bool HealthCheckEnabled { get; set; }
        public DateTime? HealthCheckStartedAt { get; set; }

        /// <summary>
        /// The setter parses the text with VersaoApp.Criar and keeps that object's ToString, so the
        /// stored text is its normalized form and Versao always matches it.
        /// </summary>
        public string Version { 
            get => _version;
            set
            {
                Versao = VersaoApp.Criar(value);
                _version = Versao.ToString();
            } 
        }

        public VersaoApp Versao { get; private set; }

        /// <summary>
        /// Builds the where clause shared by the load and all the updates, matching rows whose
        /// customer_id equals the value from DBHelper.RecuperaCnpj.
        /// </summary>
        private static string FiltroCnpj() {
            return " where customer_id = '" + DBHelper.RecuperaCnpj() + "' ";
        }

        /// <summary>
        /// Doubles backslashes and single quotes so a value can sit inside a quoted SQL literal. A
        /// null value returns null, which the string concatenation then writes as nothing.
        /// </summary>
        private static string EscapaSql(string valor)
        {
            return valor?.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// Loads the row at once. The default -1 selects it through the customer filter, and any
        /// other value selects it by id. When no row matches, the properties keep their defaults.
        /// </summary>
        public MonitorConfig(int id_=-1)
        {
            try
            {
                CarregaConfiguracoes(id_);
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Reloads through the customer filter, not through the id the instance may have been built
        /// with, and then reports the fresh Active flag. If no row is found, the previous values
        /// stay.
        /// </summary>
        public bool Conectado() {
            CarregaConfiguracoes();
            return Active;
        }


        /// <summary>
        /// The decrypted permissions are a string of flags, and character 0 is '1' when processing
        /// is allowed. For example, "101" allows processing and posting replies but not task
        /// updates. A shorter or empty text makes Substring throw, and that exception is logged and
        /// rethrown.
        /// </summary>
        public bool PermiteProcessar() {
            try
            {
                var permissoes = CriptografiaHelper.Descriptografar(Permissions);
                return permissoes.Substring(0,1)=="1";
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Reads flag character 1 of the same decrypted text.
        /// </summary>
        public bool PermiteAtualizaTarefa()
        {
            try
            {
                var permissoes = CriptografiaHelper.Descriptografar(Permissions);
                return permissoes.Substring(1, 1) == "1";
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Reads flag character 2, the one that DefinirPermissoesServico and AtualizarServerKey
        /// derive from the service environment.
        /// </summary>
        public bool PermitePostaResposta()
        {
            try
            {
                var permissoes = CriptografiaHelper.Descriptografar(Permissions);
                return permissoes.Substring(2, 1) == "1";
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Returns true when the decrypted environment starts with '0'. An empty ServiceEnvironment
        /// counts as '0': the encrypted '0' is written to the row but not to the property, so each
        /// call repeats that update until the row is reloaded.
        /// </summary>
        public bool AmbienteProducao()
        {
            try
            {
                var encriptado = CriptografiaHelper.Criptografar(0.ToString());
                if (string.IsNullOrEmpty(ServiceEnvironment))
                {
                    string Sql = @"update help_gman set service_environment = '" + encriptado + "'";
                    Sql += ",customer_id = '" + DBHelper.RecuperaCnpj() + "'";
                    Sql += FiltroCnpj();
                    BaseModel.ExecutaQuery(Sql);
                }
                else
                    encriptado = ServiceEnvironment;

                var ambiente = CriptografiaHelper.Descriptografar(encriptado);
                return ambiente.Substring(0, 1) == "0";
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// This is the plain negation, so any first character other than '0' means homologation.
        /// </summary>
        public bool AmbienteHomologacao()
        {
            return !AmbienteProducao();
        }

        /// <summary>
        /// Index 2 of the decrypted permissions becomes '1' when the enum value is 0 and '0'
        /// otherwise, and service_environment gets the enum's number as text. Both are stored
        /// encrypted, and the
        /// decrypted permissions need at least three characters.
        /// </summary>
        public bool DefinirPermissoesServico(TpServiceEnvironment serviceEnvironment) {
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    StringBuilder sb = new StringBuilder(CriptografiaHelper.Descriptografar(Permissions));
                    // For example, enum value 0 with permissions "110" gives "111", and any other
                    // value gives "110".
                    sb[2] = (int)serviceEnvironment == 0 ? '1' : '0';
                    StringBuilder permissoes = sb;

                    var permissoesEncriptada = CriptografiaHelper.Criptografar(permissoes.ToString());
                    var serviceEnviromentEncriptado = CriptografiaHelper.Criptografar(((int)serviceEnvironment).ToString());
                    string Sql = @"update help_gman set permissions = '" + permissoesEncriptada + "', service_environment = '" + serviceEnviromentEncriptado + "'";
                    Sql += ",customer_id = '" + DBHelper.RecuperaCnpj() + "'";
                    Sql += FiltroCnpj();
                    var processado = BaseModel.ExecutaQuery(Sql, conexao);
                    // The copies in memory change only after the update returns, so a failed write
                    // leaves them as they were.
                    Permissions = permissoesEncriptada;
                    ServiceEnvironment = serviceEnviromentEncriptado;
                    return processado;
                }
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Prepares the row for a new server key: the token is emptied, active is set to 0, and
        /// permissions are rebuilt from "111" with the third flag taken from the stored
        /// environment. The method returns true whenever it returns at all, since failures throw.
        /// </summary>
        public bool AtualizarServerKey()
        {
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    var permissoes = "111";
                    var serviceEnv = 0;
                    var serviceEnviromentDesencriptado = CriptografiaHelper.Descriptografar(ServiceEnvironment);
                    // A value that does not parse leaves serviceEnv at 0, so the third flag
                    // becomes '1'. A stored "1" gives "110".
                    int.TryParse(serviceEnviromentDesencriptado, out serviceEnv);

                    StringBuilder sb = new StringBuilder(permissoes);
                    sb[2] = serviceEnv == 0 ? '1' : '0';

                    // The current ServerKey and this machine's name go into the row. Token, Active
                    // and Permissions in memory are not changed.
                    string Sql = @"update help_gman set token = '',active = 0,permissions = '" + CriptografiaHelper.Criptografar(sb.ToString()) + "', server_key = '" + EscapaSql(ServerKey) + "', server_name = '" + Helper.NomeMaquina() + "' ";
                    Sql += ",customer_id = '" + DBHelper.RecuperaCnpj() + "'";
                    Sql += FiltroCnpj();
                    BaseModel.ExecutaQuery(Sql, conexao);                                                            
                }
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }

            return true;
        }

        public void AtualizarInfoAtivacao()
        {
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // Writes the value from CoreHelper.SerialHD(false) as server_key without
                    // touching the ServerKey property.
                    string Sql = @"update help_gman set server_key = '" + CoreHelper.SerialHD(false) + "' ";
                    Sql += ",customer_id = '" + DBHelper.RecuperaCnpj() + "'";
                    Sql += FiltroCnpj();
                    BaseModel.ExecutaQuery(Sql, conexao);
                }
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        public void AtivarServidor()
        {
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // The current Permissions text is encrypted, kept in memory in that form, and
                    // written together with active = 1.
                    Permissions = CriptografiaHelper.Criptografar(Permissions);
                    string Sql = @"update help_gman set token = '" + EscapaSql(Token) + "', server_key = '" + EscapaSql(ServerKey) + "', active = 1,permissions = '" + Permissions + "' ";
                    Sql += ",customer_id = '" + DBHelper.RecuperaCnpj() + "'";
                    Sql += FiltroCnpj();
                    BaseModel.ExecutaQuery(Sql, conexao);
                }
                // This runs after the connection is disposed, and only when the update did not
                // throw.
                MonitorConfigMysql.Recriar();
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// A static check made directly against the database: it returns true when the customer's
        /// row has active = 1 and a non-empty token. The instance properties play no part.
        /// </summary>
        public static bool LinearMonitorAtivado()
        {
            bool Ativado = false;
            try
            {
                StringBuilder Sql = new StringBuilder(@"select 1 from help_gman ");
                Sql.Append(FiltroCnpj());
                Sql.Append(" and active = 1 and token <> '' ");
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(Sql.ToString(), conexao))
                    {
                        Ativado = reader.Read();                        
                    }
                }
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }

            return Ativado;
        }

        /// <summary>
        /// A value is written in the format Helper.FormataData gives for MysqlDataHora, and null
        /// clears the column. HealthCheckStartedAt in memory is not changed.
        /// </summary>
        public void AtualizarDataInicioHealthCheck(DateTime? date)
        {
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    string Sql = "";
                    if (date.HasValue)
                        Sql = @"update help_gman set health_check_started_at = " + Helper.FormataData(date.Value, LinearMonitorCommons.DataFormato.MysqlDataHora);
                    else
                        Sql = @"update help_gman set health_check_started_at = null ";

                    Sql += ",customer_id = '" + DBHelper.RecuperaCnpj() + "'";
                    Sql += FiltroCnpj();
                    BaseModel.ExecutaQuery(Sql, conexao);
                }
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        public void SetarServerKeyType(int type)
        {
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // The property is set before the update, so it keeps the new value even when
                    // the update throws.
                    ServerkeyType = type;
                    string Sql = string.Format(@"update help_gman set serverKey_type = {0} ", type);
                    Sql += ",customer_id = '" + DBHelper.RecuperaCnpj() + "'";
                    Sql += FiltroCnpj();
                    BaseModel.ExecutaQuery(Sql, conexao);
                }
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Empties token, server_key and permissions and sets active to 0 on the customer's row.
        /// </summary>
        public void DesativarServidor()
        {
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    Permissions = CriptografiaHelper.Criptografar(Permissions);
                    string Sql = @"update help_gman set token = '', server_key = '', active = 0, permissions ='' ";
                    Sql += ",customer_id = '" + DBHelper.RecuperaCnpj() + "'";
                    Sql += FiltroCnpj();
                    BaseModel.ExecutaQuery(Sql, conexao);
                }
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// The flag is inverted: true writes enabled = 0 and false writes 1. The Enabled property
        /// is not changed, and no connection is opened here, so ExecutaQuery receives none.
        /// </summary>
        public void HabilitarServidor(bool desabilitar)
        {
            try
            {
                string Sql = string.Format(@"update help_gman set enabled = {0}", desabilitar ? 0 : 1);
                Sql += ",customer_id = '" + DBHelper.RecuperaCnpj() + "'";
                Sql += FiltroCnpj();
                BaseModel.ExecutaQuery(Sql);
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Writes the running application's version to the row and then calls
        /// AtualizarVersaoSolucoes.Enviar. The Version property keeps the loaded value, so
        /// VersaoBancoDiferenteDaAplicacao still compares against the old text until the row is
        /// reloaded.
        /// </summary>
        public void AtualizarVersaoApp()
        {
            try
            {
                string versao = VersaoApp.RecuperaVersaoCorrente().ToString();
                string Sql = string.Format(@"update help_gman set version = '{0}'", versao);
                Sql += ",customer_id = '" + DBHelper.RecuperaCnpj() + "'";
                Sql += FiltroCnpj();
                DBHelper.ExecutaInstrucaoSQL(Sql);
                MideZo.Core.Modules.Health.AtualizarVersaoSolucoes.Enviar();
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }

        /// <summary>
        /// Compares the running application's version with Versao, which comes from the last row
        /// load.
        /// </summary>
        public bool VersaoBancoDiferenteDaAplicacao()
        {
            VersaoApp versaoApp = VersaoApp.RecuperaVersaoCorrente();
            return !versaoApp.Equals(Versao);
        }

        /// <summary>
        /// The constructor and Conectado both call this. An exception is logged and then rethrown
        /// as a new Exception that keeps the message and carries the original as its inner
        /// exception.
        /// </summary>
        private void CarregaConfiguracoes(long id_ = -1)
        {
            try
            {
                string Sql = @"select id, token, server_key,active, running, permissions, enabled, serverkey_type, service_environment, health_check_enabled, health_check_started_at, version, health_check_started_at from help_gman ";
                // A value of -1 selects the row through the customer filter. Any other id is
                // written into the where clause as a number.
                if (id_.Equals(-1))
                    Sql += FiltroCnpj();
                else
                    Sql += string.Format(" where id = {0}", id_);
                
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader reader = DBHelper.RecuperaReader(Sql, conexao))
                    {
                        if (reader.Read())
                        {                            
                            // Only the first row read is used. The property setters run here as
                            // well, so server_key loses its dots and version is normalized through
                            // VersaoApp.
                            Token = reader.GetString(reader.GetOrdinal("token"));
                            Permissions = reader.GetString(reader.GetOrdinal("permissions"));
                            ServiceEnvironment = reader.GetString(reader.GetOrdinal("service_environment"));
                            ServerKey = reader.GetString(reader.GetOrdinal("server_key"));
                            Version = reader.GetString(reader.GetOrdinal("version"));

                            Active = DBHelper.RecuperaCampoReader(reader, "active");
                            Running = DBHelper.RecuperaCampoReader(reader, "running");
                            Enabled = DBHelper.RecuperaCampoReader(reader, "enabled");
                            HealthCheckEnabled = DBHelper.RecuperaCampoReader(reader, "health_check_enabled");
                            ServerkeyType = DBHelper.RecuperaCampoReader(reader, "serverkey_type");
                            // Cleared first, so that a NULL column also clears a date left over
                            // from an earlier load.
                            HealthCheckStartedAt = null;
                            if (!reader.IsDBNull(reader.GetOrdinal("health_check_started_at")))
                                HealthCheckStartedAt = reader.GetDateTime(reader.GetOrdinal("health_check_started_at"));
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                DBHelper.TrataErroLog(Ex, MethodBase.GetCurrentMethod());
                throw new Exception(Ex.Message, Ex);
            }
        }
    }
}
