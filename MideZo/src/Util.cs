/*
 * Static helpers shared by the application, grouped into one class. They read version numbers from
 * the registry, the running assembly and database tables, and they switch the WS configuration on
 * or off. Other helpers open a TCP port in the Windows Firewall, create and drop temporary table
 * copies, pick the next code or a cutoff date, and compress text or files. A product margin
 * calculation is also here. Each database helper opens its own connection and reader per call
 * inside using blocks, so nothing stays open between calls. Most methods catch and rethrow, so
 * failures reach the caller unchanged.
 */
using MideZo.Model.AtualizacaoAutomatica;
using LinearMonitorCommons;
using Microsoft.Win32;
using SimpleInjector;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization.Json;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using DorveTo;
using DorveTo.Model.AnaliseNFCe;
using EvneNex.DB;
using EvneNex.Model;
using static EvneNex.Repositorio;
using DBHelper = EvneNex.DB.DBHelper;
using TrataErro = LinearMonitorCommons.TrataErro;

namespace MideZo
{
	public class Util
    {
		public const int NumeroErroParametroDesconfigurado = -987654321;
		public const int NumeroErroDadosIntegracaoDesconfigurado = -987651234;

		public const int PidExistente = -159951357;
		public const int ExclusaoScanntechNaoPermitida = -135715775;
		public static bool AtualizandoSistema = false;

        public const string Secret = "<secret>";

        /// <summary>
        /// Process-wide SimpleInjector container; it is null until some caller assigns it.
        /// </summary>
        public static Container Service { get; set; }

        public static string ReplaceAll(string texto, char[] caracteres, string substituicao)
        {
            // Replaces the characters in array order, each with the whole substitution string. For
            // example, "a-b/c" with ['-','/'] and "" gives "abc". A later character is also
            // replaced inside text inserted by an earlier step when the substitution contains it.
            return caracteres.Aggregate(texto, (str, item) => str.Replace(item.ToString(), substituicao));
        }

        /// <summary>
        /// Reads the Release value of the .NET Framework 4 Full key from the 32-bit registry view
        /// and maps it through CheckFor45DotVersion. It returns 0 when the key or the value is
        /// absent, and any registry exception propagates.
        /// </summary>
        public static int VersaoAtualDotNet()
        {
            try
            {
                int releaseKey = 0;

                using (RegistryKey ndpKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
                                                       .OpenSubKey(@"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\"))
                {
                    if (ndpKey != null && ndpKey.GetValue("Release") != null)
                    {
                        releaseKey = CheckFor45DotVersion(Convert.ToInt32(ndpKey.GetValue("Release")));
                    }
                    else
                    {
                        return 0;
                    }
                }

                return releaseKey;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static DateTime UltimoDiaMes(DateTime data_)
        {
            // Keeps the year and month, sets the day to the month's length and drops the time. A
            // February input in a leap year gives day 29 at 00:00.
            return new DateTime(data_.Year, data_.Month, DateTime.DaysInMonth(data_.Year, data_.Month));
        }

        /// <summary>
        /// Thresholds are tested from highest to lowest, so the first match wins and yields
        /// major*100+minor*10+patch. For example, 461808 or more gives 472, 394300 gives 461, and
        /// anything below 378389 gives 0. Release values newer than the top threshold still report
        /// 472.
        /// </summary>
        private static int CheckFor45DotVersion(int releaseKey)
        {
            if (releaseKey >= 461808)
            {
                return 472; //.NET Framework 4.7.2
            }

            if (releaseKey >= 461308)
            {
                return 471; //.NET Framework 4.7.1
            }

            if (releaseKey >= 460798)
            {
                return 470; //.NET Framework 4.7 installed on Windows 10 Version 1703
            }

            if (releaseKey >= 394802)
            {
                return 462; //.NET Framework 4.6.2 installed on Windows 10 anniversary update and all other OS versions
            }

            if (releaseKey >= 394254)
            {
                return 461; //NET Framework 4.6.1
            }

            if (releaseKey >= 393295)
            {
                return 460; //NET Framework 4.6 installed on Windows 10
            }

            if (releaseKey >= 393273)
            {
                return 460; //NET Framework 4.6 installed on all other OS versions
            }

            if (releaseKey >= 379893)
            {
                return 452; //NET Framework 4.5.2 Installed
            }

            if (releaseKey >= 378675)
            {
                return 451; //NET Framework 4.5.1 Installed on Windows 8.1
            }

            if (releaseKey >= 378389)
            {
                return 450; //NET Framework 4.5 installed on all other OS versions
            }

            return 0; //Algo deu errado!
        }

        /// <summary>
        /// Returns false at once on a non-server machine. When url is empty it falls back to the
        /// stored base_url, and it returns false if that is empty too. Otherwise it saves an
        /// enabled configuration, and the result is whatever Gravar returns. Publicador is started
        /// only when iniciarImediatamente is set, and that does not change the result.
        /// </summary>
        public static bool IniciarServicoWSLinear(string url, bool portaLiberadaNoFirewall, bool iniciarImediatamente = false)
        {
            if (!Helper.MaquinaServidor()) return false;

            if (string.IsNullOrEmpty(url))
            {
                url = DBHelper.LerNome("wslinear_configuracoes", null, "base_url", "C");
            }

            if (string.IsNullOrEmpty(url))
                return false;

            try
            {
                ConfiguracaoWSLinear conf = new ConfiguracaoWSLinear
                {
                    BaseUrl = url,
                    Habilitado = true,
                    PortaLiberadaNoFirewall = portaLiberadaNoFirewall,
                    PossuiErro = false,
                    MensagemErro = string.Empty
                };

                var retorno = conf.Gravar();

                // Runs only after Gravar has returned. An exception from Gravar skips the start
                // and reaches the caller.
                if (iniciarImediatamente)
                    Publicador.Startar(url);

                return retorno;
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Saves a disabled configuration with the firewall flag cleared and returns the result of
        /// Gravar. No call to Publicador is made here; only the stored configuration changes.
        /// </summary>
        public static bool PararServicoWSLinear(string baseUrl)
        {
            try
            {
                ConfiguracaoWSLinear conf = new ConfiguracaoWSLinear
                {
                    BaseUrl = baseUrl,
                    Habilitado = false,
                    PortaLiberadaNoFirewall = false,
                    PossuiErro = false,
                    MensagemErro = string.Empty
                };

                return conf.Gravar();
            }
            catch (Exception)
            {
                throw;
            }
        }

        private const string CLSID_FIREWALL_MANAGER = "{304CE942-6E39-40D8-943A-B913C40C9CD4}";

        private static NetFwTypeLib.INetFwMgr GetFirewallManager()
        {
            // Creates the firewall manager COM object from its class id by late binding. The as
            // cast yields null if the object does not expose INetFwMgr.
            Type objectType = Type.GetTypeFromCLSID(new Guid(CLSID_FIREWALL_MANAGER));

            return Activator.CreateInstance(objectType) as NetFwTypeLib.INetFwMgr;
        }

        private const string PROGID_OPEN_PORT = "HNetCfg.FWOpenPort";

        public static bool AbrirPortaFirewall(string descricao, int porta)
        {
            // remove regras antes criadas, para nao duplicar e dar prolema de policy não enviada
            RemoverRegraFirewall(descricao);
            
            // Creating the port object and the manager happens outside the try, so a COM failure
            // there throws instead of returning false. Only a failure while adding the port gives
            // false.
            Type type = Type.GetTypeFromProgID(PROGID_OPEN_PORT);
            NetFwTypeLib.INetFwOpenPort openPort = Activator.CreateInstance(type) as NetFwTypeLib.INetFwOpenPort;
            openPort.Name = descricao;
            openPort.Port = porta;
            // The port is opened for TCP, for every remote scope and for any IP version, in the
            // current profile's global list.
            openPort.Scope = NetFwTypeLib.NET_FW_SCOPE_.NET_FW_SCOPE_ALL;
            openPort.Protocol = NetFwTypeLib.NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_TCP;
            openPort.IpVersion = NetFwTypeLib.NET_FW_IP_VERSION_.NET_FW_IP_VERSION_ANY;

            NetFwTypeLib.INetFwMgr mgr = GetFirewallManager();
            try
            {
                mgr.LocalPolicy.CurrentProfile.GloballyOpenPorts.Add(openPort);
            }
            catch (Exception)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Walks every rule of the FwPolicy2 policy and removes those whose name contains nomeRegra
        /// anywhere. For example, "WS" also removes "WS Extra". Each removal goes through a freshly
        /// created policy object. Any exception is logged and ends the walk, so rules not yet
        /// visited stay in place and the caller continues.
        /// </summary>
        private static void RemoverRegraFirewall(string nomeRegra)
        {
            try
            {
                Type tNetFwPolicy2 = Type.GetTypeFromProgID("HNetCfg.FwPolicy2");
                NetFwTypeLib.INetFwPolicy2 politica = (NetFwTypeLib.INetFwPolicy2)Activator.CreateInstance(tNetFwPolicy2);
                var currentProfiles = politica.CurrentProfileTypes;

                foreach (NetFwTypeLib.INetFwRule rule in politica.Rules)
                {
                    // IndexOf(string) is case-sensitive, so a rule named in different case is
                    // kept.
                    if (rule.Name.IndexOf(nomeRegra) != -1)
                        ((NetFwTypeLib.INetFwPolicy2)Activator.CreateInstance(tNetFwPolicy2)).Rules.Remove(rule.Name);
                }
            }
            catch
            {
                TrataErro.EscreverLog("Erro ao remover a regra '" + nomeRegra + "' do Firewall");
                //se der erro apenas segue o processo
            }
        }

        public static bool VerificaSeUrlValida(string url)
        {
            try
            {
                return Uri.TryCreate(url, UriKind.Absolute, out Uri uriResult) && (uriResult.Scheme == Uri.UriSchemeHttp || uriResult.Scheme == Uri.UriSchemeHttps);                
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Each read calls the database helper again; no value is cached here.
        /// </summary>
        public static string RecuperaCnpj => DBHelper.RecuperaCnpj();

        public static string RecuperaNomeServicoMonitor => DBHelper.RecuperaNomeServicoMonitor();

        public static Version RecuperaVersaoZenbeZo()
        {
            string query = $@" SELECT codigo_versao FROM versao_zenbezo";
            using (IDbConnection dbConexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            {
                using (IDataReader dr = DBHelper.RecuperaReader(query, dbConexao))
                {
                    if (dr.Read())
                    {
                        string codigoVersao = dr.GetString(0);
                        string erro = $@"Formato do campo codigo_versao da tabela versao_zenbezo está incorreto.";
                        if (codigoVersao.IndexOf('.') == 0)
                        {
                            throw new MonitorException(erro);
                        }
                        
                        // An empty string splits into one part, so it fails the four-part check
                        // below.
                        List<string> lsVersao = codigoVersao.Split('.').ToList();

                        if (lsVersao.Count() < 4)
                        {
                            throw new MonitorException(erro);
                        }

                        return new Version(int.Parse(lsVersao[0]), int.Parse(lsVersao[1]), int.Parse(lsVersao[2]), int.Parse(lsVersao[3]));
                    }
                    else
                    {
                        return new Version(1, 0, 0, 0);
                    }
                }
            }
        }

        public static Version RecuperaVersaoDorvaTro()
        {
            try
            {
                string query = "SELECT versao_completa FROM versao";

                using (IDbConnection dbConexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = DBHelper.RecuperaReader(query, dbConexao, -1))
                    {
                        if (dr.Read())
                        {
                            var versao = dr.GetString(dr.GetOrdinal("versao_completa"));
                            var arVersao = new string[3];

                            // Appending ".0.0" pads short strings to at least three parts, so "3"
                            // splits into 3, 0, 0. Only the first three parts are read, so
                            // "3.12.45" splits into five parts and the last two are ignored.
                            if (string.IsNullOrEmpty(versao))
                            {
                                arVersao[0] = "0";
                                arVersao[1] = "0";
                                arVersao[2] = "0";
                            }
                            else
                                arVersao = (versao + ".0.0").Split(new char[] { '.' });


                            // The third dotted part becomes Revision and Build is always 0.
                            // Example: "3.12.45" gives 3.12.0.45; missing parts count as 0, so
                            // "0" gives 0.0.0.0. No row returns null.
                            return new Version(int.Parse(arVersao[0]), int.Parse(arVersao[1]),  0, int.Parse(arVersao[2]));
                        }
                        else
                        {
                            return null;
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Counts monitor_processamentos rows with habilitado = 1. It uses the LinearMonitorCommons
        /// connection with the EvneNex reader. The trailing 0 is reached only if the count query
        /// returns no row.
        /// </summary>
        public static int TotalProcessamentosHabilitados()
        {
            try
            {
                string query = "select coalesce(count(id_processamento),0) as total from monitor_processamentos where habilitado = 1";

                using (IDbConnection dbConexao = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, dbConexao, -1))
                    {
                        if (dr.Read())
                        {
                            return dr.GetInt32(dr.GetOrdinal("total"));
                        }
                    }
                }


            }
            catch (System.Exception ex__)
            {
                throw;
            }

            return 0;
        }

        /// <summary>
        /// Builds "major.minor.build.revision" from the assembly that contains this class. With
        /// recuperaData, it appends " - " and the file's last write time in local time, formatted
        /// dd/MM/yyyy HH:mm.
        /// </summary>
        public static string VersaoAtualMideZo(bool recuperaData = false)
        {
            try
            {
                int versaoMaior = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major;
                int versaoMenor = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor;
                int build = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build;
                int revisao = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Revision;
                string dataExe = "";

                if (recuperaData)
                {
                    FileInfo fileInfo = new FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location);
                    dataExe = " - " + fileInfo.LastWriteTime.ToString("dd/MM/yyyy HH:mm");
                }

                return versaoMaior.ToString() + "." + versaoMenor.ToString() + "." + build.ToString() + "." + revisao.ToString() + dataExe;
            }
            catch (System.Exception ex__)
            {
                throw;
            }
        }

        /// <summary>
        /// Turns the update check into display text. A null result from the server call is reported
        /// as "Sim", any other result as "Não", and any exception as the no-access message. Callers
        /// get text, not a flag.
        /// </summary>
        public static async Task<string> VersaoMideZoAtualizada()
        {
            string retorno = "";
            try
            {
                var retornoAtualizacao = await AtualizacaoRequest.RecuperaVersaoDisponivelAsync();

                if (retornoAtualizacao == null)
                    retorno = "Sim";
                else
                    retorno = "Não";
            }
            catch (System.Exception e)
            {
                retorno = "Sem Acesso ao Servidor de atualização.";
            }

            return retorno;
        }

        /// <summary>
        /// Synchronous counterpart of VersaoMideZoAtualizada using RecuperaVersaoDisponivel, with
        /// the same three possible strings.
        /// </summary>
        public static string VersaoWSLinearAtualizada()
        {
            string retorno = "";
            try
            {
                var request = AtualizacaoRequest.RecuperaVersaoDisponivel();

                if (request == null)
                    retorno = "Sim";
                else
                    retorno = "Não";
            }
            catch (System.Exception e)
            {
                retorno = "Sem Acesso ao Servidor de atualização.";
            }

            return retorno;
        }

        public static System.DateTime DataVersaoSG()
        {
            try
            {
                // limit 1 has no order by, so with several rows the query does not specify which
                // row's date is returned.
                string query = "select dataversao from versao limit 1";

                using (IDbConnection dbConexao = EvneNex.DB.DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, dbConexao, -1))
                    {
                        if (dr.Read())
                        {
                            return dr.GetDateTime(dr.GetOrdinal("dataversao"));
                        }
                        else
                        {
                            // A table without rows is reported as an exception, never as a default
                            // date.
                            throw new System.Exception("Versão não encontrada!");
                        }
                    }
                }
            }
            catch (System.Exception ex__)
            {
                throw;
            }
        }

        public static decimal FormataValorDecimal(decimal value, int casasDecimais = 2)
        {
            try
            {
                // Rounds by formatting with a pattern of casasDecimais zeros and parsing the text
                // back in the current culture. For example, 12.3456 with 2 uses "0.00" and gives
                // 12.35. A negative casasDecimais throws from the string constructor.
                return Convert.ToDecimal(string.Format("{0:0." + new string('0', casasDecimais) + "}", value));
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// Returns max(campo) + 1, or 1 when the table is empty or the max is NULL. For example, a
        /// max of 41 gives 42. Table and field are placed into the query text as given, so they
        /// must be valid names.
        /// </summary>
        public static long ProximoCodigo(string tabela, string campo)
        {
            long retorno = 1;
            try
            {
                string query = string.Format("select max({0}) as codigo from {1}", campo, tabela);

                using (IDbConnection dbConexao = EvneNex.DB.DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, dbConexao, -1))
                    {
                        if (dr.Read() && !dr.IsDBNull(dr.GetOrdinal("codigo")))
                        {
                            retorno += Convert.ToInt64(dr.GetValue(dr.GetOrdinal("codigo")));
                        }
                    }
                }
            }
            catch (System.Exception ex__)
            {
                throw;
            }

            return retorno;
        }

        public static void TrataErroLog(System.Exception ex_, MethodBase metodo_, string observacoes_ = null)
        {
            EvneNex.DB.DBHelper.TrataErroLog(ex_, metodo_, observacoes_);
        }

        /// <summary>
        /// Creates a new table named by RetornaNomeTabelaTemporaria from a select of campos over
        /// nomeTabela. All four parts are concatenated directly, so an empty condicao or ordenacao
        /// leaves a dangling where or order by. Errors are logged and rethrown. The returned name
        /// is what ExcluirCopiaTabela expects.
        /// </summary>
        public static string CriarCopiaTabela(string nomeTabela, string campos, string condicao, string ordenacao)
        {
            try
            {
                string retorno = LinearMonitorCommons.DB.DBHelper.RetornaNomeTabelaTemporaria();

                string instrucaosql = $@"create table " + retorno;
                instrucaosql += $@" select " + campos + " from " + nomeTabela + " where " + condicao + " order by " + ordenacao;
                DBHelper.ExecutaInstrucaoSQL(instrucaosql, false);

                return retorno;
            }
            catch (System.Exception erro_)
            {
                EvneNex.DB.DBHelper.TrataErroLog(erro_, System.Reflection.MethodInfo.GetCurrentMethod(), null);
                throw;
            }
        }

        public static bool ExcluirCopiaTabela(string nomeTabela)
        {
            try
            {
                // An empty name returns false. Any other name returns true, whether or not a table
                // was dropped.
                if (nomeTabela == "")
                    return false;

                long isLong;
                // Drops only names of the form "tabtemp" followed by digits, such as
                // "tabtemp12345". A name shorter than seven characters throws from Substring, and
                // a null name throws on the Substring call.
                if (nomeTabela.Substring(0,7) == "tabtemp" &&
                    long.TryParse(nomeTabela.Substring(7), out isLong))
                    DBHelper.ExecutaInstrucaoSQL($@"drop table if exists " + nomeTabela);

                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static string FormataDecimalMysql(object valor)
        {
            try
            {
                // Expects text with comma as decimal separator and dot as grouping: "1.234,56"
                // gives "1234.56". A dot is always removed, so "12.5" gives "125". A null valor
                // throws.
                return valor.ToString().Replace(".", "").Replace(",", ".");
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static bool NumeroInteiro(string numero)
        {
            try
            {
                int teste;
                // Uses the current culture. Null, empty and out-of-range text such as "3000000000"
                // give false.
                return int.TryParse(numero, out teste);
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static int RetornaParteDecimal(decimal numero)
        {
            try
            {
                // Depends on ToString producing a comma separator. The digits keep the decimal's
                // scale, so 12.50m gives 50 while 12.5m gives 5. Under a culture using '.' the
                // result is 0, and a fraction longer than int allows throws.
                string texto = numero.ToString();
                int posicaoVirgula = texto.IndexOf(',');

                if (posicaoVirgula < 0)
                    return 0;

                return int.Parse(texto.Substring(posicaoVirgula + 1));
            }
            catch (Exception)
            {
                throw;
            }
        }

        public static T DeserializeJSon<T>(string jsonData)
        {
            try
            {
                // T must be readable by DataContractJsonSerializer. The text is read as UTF-8, and
                // a null jsonData throws from GetBytes.
                DataContractJsonSerializer serializer = new DataContractJsonSerializer(typeof(T));
                MemoryStream mStream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(jsonData));

                return (T)serializer.ReadObject(mStream);
            }
            catch (Exception)
            {
                throw;
            }
        }
        
        public static bool ExisteProcedure(string nomeProcedure)
        {
            try
            {
                // Backslashes are doubled first and each quote is doubled after, so "O'x" becomes
                // "O''x" inside the literal. A null name becomes empty.
                string nomeProcedureSeguro = (nomeProcedure ?? "").Replace("\\", "\\\\").Replace("'", "''");
                string query = "show procedure status where db = '" + Ini.NomeBanco + "' and name = '" + nomeProcedureSeguro + "'";

                using (IDbConnection dbConexao = EvneNex.DB.DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (IDataReader dr = EvneNex.DB.DBHelper.RecuperaReader(query, dbConexao, -1))
                    {
                        // Any row returned by SHOW PROCEDURE STATUS for this database and name
                        // means the procedure exists.
                        return (dr.Read());
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }
        /// <summary>
        /// Comprime a string passada por parametro e retorna a string comprimida em base64
        /// </summary>
        /// <param name="input">string a comprimir</param>
        /// <returns>string comprimida</returns>
        public static string CompressJSON(string input)
        {
            byte[] compressed;
            using (var memory = new MemoryStream())
            {
                // The gzip stream is disposed at the end of this inner block, which writes its
                // remaining data and trailer. ToArray is called only afterwards and still works on
                // the closed MemoryStream. Reading earlier would give incomplete data.
                using (var gzip = new GZipStream(memory, CompressionMode.Compress))
                using (var inputc = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(input)))
                {
                    inputc.CopyTo(gzip);
                }

                compressed = memory.ToArray();
            }

            return Convert.ToBase64String(compressed);
        }

        /// <summary>
        /// Reads the "data" column of every row of query_, sorts descending and returns the
        /// quantidadeDatas_-th most recent date. With dates D5 &gt; D4 &gt; … &gt; D1 and 3, it
        /// returns D3. With fewer rows it returns the oldest, and with 0 or less the newest.
        /// Duplicate dates count separately, and no rows give year 1, month 1, day 1.
        /// </summary>
        public static DateTime RecuperaDataCorte(string query_, int quantidadeDatas_)
        {
            var retorno = new DateTime(1, 1, 1);
            List<mGlobal> lsDatas = new List<mGlobal>();

            using (IDbConnection dbConexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            {
                using (IDataReader dr = DBHelper.RecuperaReader(query_, dbConexao))
                {
                    if (DBHelper.HasRow(dr))
                    {

                        while (dr.Read())
                        {
                            lsDatas.Add(new mGlobal { CampoData = DBHelper.RecuperaCampoReader(dr, "data") });
                        }
                    }
                }
            }

            if (lsDatas.Any())
            {
                int i = 0;
                foreach (var obj in lsDatas.OrderByDescending(o => o.CampoData))
                {
                    retorno = obj.CampoData;
                    i++;

                    if (i >= quantidadeDatas_)
                        break;
                }

                lsDatas.Clear();
            }

            return retorno;
        }

        public static string ObrigaAlfa(string texto)
        {
            // Regex character class. Each listed symbol, including brackets, backtick, acute
            // accent and ordinal signs, is removed.
            string caracteresInvalidos = "[\\&#{}[\\]|`´^?!=@ªº%$']";

            texto = Regex.Replace(texto, caracteresInvalidos, "");

            // Both strings have 46 characters and map by position. A character added to one must
            // be added at the same index of the other, or letters shift or indexing fails. For
            // example, "Ação #1!" becomes "Acao 1".
            string com_acento = "ÄÅÁÂÀÃäáâàãÉÊËÈéêëèÍÎÏÌíîïìÖÓÔÒÕöóôòõÜÚÛüúûùÇç";
            string sem_acento = "AAAAAAaaaaaEEEEeeeeIIIIiiiiOOOOOoooooUUUuuuuCc";

            for (int i = 0; i < com_acento.Length; i++)
            {
                texto = texto.Replace(com_acento[i].ToString(), sem_acento[i].ToString());
            }

            return texto;
        }

        public static void ComprimirArquivo(string arquivo, string destino)
        {
            Dictionary<string, string> dctArquivos = new Dictionary<string, string>();
            // The file is stored under its bare name, without folders.
            dctArquivos.Add(arquivo, Path.GetFileName(arquivo));

            ComprimirArquivo(dctArquivos, destino);

            dctArquivos.Clear();
        }

        public static void ComprimirArquivo(Dictionary<string, string> arquivos, string destino)
        {
            // Update mode creates destino if absent and otherwise adds to the existing archive.
            // CreateEntryFromFile adds a new entry even when the name already exists.
            using (ZipArchive archive = ZipFile.Open(destino, ZipArchiveMode.Update))
            {
                foreach (var arq in arquivos)
                {
                    archive.CreateEntryFromFile(arq.Key, arq.Value, CompressionLevel.Optimal);
                }
            }
        }

        /// <summary>
        /// Calcula a margem do produto operando com venda x custo
        /// </summary>
        /// <param name="codProd">Código do produto no sistema</param>
        /// <param name="Venda">Valor da venda executada</param>
        /// <param name="codEmpresa">Código do estoque de venda</param>
        /// <param name="vrPMZ">Variável de retorno de referência do valor de custo</param>
        /// <param name="compra">Valor de custo</param>
        /// <param name="Quant">Quantidade vendida</param>
        /// <param name="bSobCompra">Indica se para apuração do percentual se utilizará a base venda ou compra</param>
        /// <param name="bSimples">Indica se a empresa pertente ao regime do Simples Nacional</param>
        /// <param name="Custo">Valor de custo (sobrepõe o campo custo do produto)</param>
        /// <param name="DespOper">Valor de custo da despesa operacional</param>
        /// <param name="DespOperPerc">Percentual de custo da despesa operacional</param>
        /// <param name="vAliqIcms">Alíquota de ICMS (sobrepõe o campo alíquota ICMS da tabela de produto)</param>
        /// <param name="sCSTPIS">Código de situação tributária Pis/Cofins</param>
        /// <param name="cAliqPISCOFINS">Alíquota PIS/Cofins</param>
        /// <returns>Retornará o valor percentual da venda em comparação a compra</returns>
        public static decimal CalcMargemAplicada(long codProd, decimal Venda, string codEmpresa, ref decimal vrPMZ, decimal compra = -1, decimal Quant = 1,
            bool bSobCompra = false, bool bSimples = false, decimal Custo = -1, double DespOper = -1, double DespOperPerc = -1, decimal vAliqIcms = -1,
            decimal vRedIcms = -1, string sCSTPIS = "", decimal cAliqPISCOFINS = -1)
        {
            try
            {
                double impPISCOFINS = 0;
                double despOperacional = 0;
                double impICMS = 0;
                double redICMS = 0;
                double aliquotaIcmsSimples = 0;
                decimal margem = 0;
                // Selects the method by the company's CALCULO_MARGEM parameter. Values other than
                // "1" and "2" return 0 and leave vrPMZ unchanged. codEmpresa must be numeric for
                // Convert.ToInt32.
                string metodoCalcMargem = Helper.RecuperarParametro<string>("CALCULO_MARGEM", Convert.ToInt32(codEmpresa));

                bool bReduzIcms = false;
                if (Helper.RecuperarParametro<string>("CALCULO_MARGEM_REDUZICMS", Convert.ToInt32(codEmpresa)) == "SIM")
                    bReduzIcms = true;

                if (metodoCalcMargem == "1")
                {
                    // Method 1 loads the product row with its PIS/Cofins sum and ICMS rates.
                    // Arguments not equal to -1 override the loaded values below.
                    string query = "select es1_cod, es1_pisconfins, es1_tributacao, es1_redicm, es1_ret_efetiva, es1_prcusto, es1_desp_oper, es1_desp_oper_perc, ";
                    query += "(tab_valor + tab_cofins) as piscofins, icms.valor as icms, icms.simples as icms_simples from es1 ";
                    query += " left join st_piscofins on st_piscofins.tab_cod = es1.es1_pisconfins ";
                    query += " left join icms on icms.codigo = es1.es1_tributacao ";
                    query += string.Format(" where es1_cod = {0} and es1.es1_empresa = {1}", codProd, codEmpresa);
                    using (IDbConnection dbConexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                    {
                        using (IDataReader dr = DBHelper.RecuperaReader(query, dbConexao))
                        {
                            if (dr.Read())
                            {
                                impPISCOFINS = cNum(DBHelper.RecuperaCampoReader(dr, "piscofins"));

                                if (cAliqPISCOFINS > -1)
                                    impPISCOFINS = Convert.ToDouble(cAliqPISCOFINS);


                                // Deve-se ser feita uma comparação do código CST com determinados valores já que "são venda e outros"
                                // ao invés de apenas venda (caso da CST = '02')
                                if (sCSTPIS != "")
                                {
                                    // For example, CST "06" and "70" zero PIS/Cofins, while "01",
                                    // "02" and "50" keep it. A non-numeric sCSTPIS throws.
                                    if (Convert.ToInt32(sCSTPIS) > 2 && Convert.ToInt32(sCSTPIS) < 50)
                                    {
                                        impPISCOFINS = 0;
                                    }
                                    if (Convert.ToInt32(sCSTPIS) >= 70)
                                    {
                                        impPISCOFINS = 0; ;
                                    }
                                }

                                impICMS = cNum(DBHelper.RecuperaCampoReader(dr, "icms"));

                                redICMS = cNum(DBHelper.RecuperaCampoReader(dr, "es1_redicm"));

                                // A company with presumed credit "1" and a positive
                                // es1_ret_efetiva uses that rate as ICMS. Reduction is also
                                // disabled so the rate is not reduced again below.
                                if (EvneNex.DB.DBHelper.LerNome("empresa", "emp_codigo = " + codEmpresa, "emp_creditopresumido", "N") == "1" && Convert.ToDecimal(DBHelper.RecuperaCampoReader(dr, "es1_ret_efetiva")) > 0)
                                {
                                    impICMS = cNum(DBHelper.RecuperaCampoReader(dr, "es1_ret_efetiva"));
                                    redICMS = 0;
                                    bReduzIcms = false;
                                }

                                // -1 means "take from the product row". If no row was read they
                                // stay -1 until reset to 0 below, and compra stays -1, which
                                // returns 0.
                                if (DespOper == -1)
                                    DespOper = cNum(DBHelper.RecuperaCampoReader(dr, "es1_desp_oper"));

                                if (DespOperPerc == -1)
                                    DespOperPerc = cNum(DBHelper.RecuperaCampoReader(dr, "es1_desp_oper_perc"));

                                if (compra == -1)
                                    compra = Convert.ToDecimal(cNum(DBHelper.RecuperaCampoReader(dr, "es1_prcusto")));

                                aliquotaIcmsSimples = cNum(DBHelper.RecuperaCampoReader(dr, "icms_simples"));
                            }
                        }
                    }

                    if (vAliqIcms != -1)
                        impICMS = Convert.ToDouble(vAliqIcms);

                    if (vRedIcms != -1)
                        redICMS = Convert.ToDouble(vRedIcms);

                    if (DespOper == -1)
                        DespOper = 0;

                    if (DespOperPerc == -1)
                        DespOperPerc = 0;

                    // Custo wins over both the argument compra and the stored cost.
                    if (Custo != -1)
                        compra = Custo;

                    if (compra == -1)
                        return 0;

                    if (Venda == 0)
                        return 0;

                    // Expense percent is the company parameter plus the Simples rate when the
                    // global SIMPLES_NACIONAL parameter is "SIM".
                    despOperacional = Convert.ToDouble(Helper.RecuperarParametro<decimal>("DESPESA_OPERACIONAL", Convert.ToInt32(codEmpresa)));

                    if (Helper.RecuperarParametro<string>("SIMPLES_NACIONAL") == "SIM")
                    {
                        despOperacional += Convert.ToDouble(Helper.RecuperarParametro<decimal>("SIMPLES_NACIONAL_ALIQUOTA", Convert.ToInt32(codEmpresa)));
                    }

                    // Only compra is multiplied by Quant, so Venda must already be the total for
                    // Quant units. For example, Venda 10 and cost 6 give a gross margin of 40
                    // percent of the sale.
                    compra = compra * Quant;

                    margem = Convert.ToDecimal(Venda - compra);

                    margem = (margem / Venda) * 100;

                    // Without debit/credit, or for a Simples company, no tax is deducted.
                    if (Helper.RecuperarParametro<string>("DEBITO_CREDITO", Convert.ToInt32(codEmpresa)) == "NAO")
                    {
                        impICMS = 0;
                        impPISCOFINS = 0;
                        redICMS = 0;
                    }

                    if (bSimples)
                    {
                        impICMS = 0;
                        impPISCOFINS = 0;
                        redICMS = 0;
                    }

                    // Reduction cuts the rate by redICMS percent, so 18 with 50 gives 9.
                    if ((bReduzIcms) && (impICMS > 0) && (redICMS > 0))
                        impICMS = EvneNex.Util.Moeda((impICMS * (100 - redICMS)) / 100, 2);

                    if (DBHelper.LerNome("empresa", " emp_regime in(1,2) and emp_codigo = " + codEmpresa, "emp_regime", "N") != "0")
                    {
                        if (aliquotaIcmsSimples > 0)
                            impICMS = aliquotaIcmsSimples;
                    }

                    // PIS/Cofins is taken over the base without ICMS, so 9.25 with ICMS 18 becomes
                    // 9.25*82/100 = 7.585.
                    if (impICMS > 0 && impPISCOFINS > 0)
                        impPISCOFINS = (impPISCOFINS * (100 - impICMS)) / 100;

                    // Net margin is the gross percent minus the percent deductions. Continuing 40
                    // with 7.585, expenses 5, DespOperPerc 0 and ICMS 18, it is about 9.4. This
                    // must run before the variables are reused as money amounts below.
                    margem = EvneNex.Util.Moeda(Convert.ToDecimal(Convert.ToDouble(margem) - impPISCOFINS - despOperacional - DespOperPerc - impICMS), 2);

                    // The rates are now converted to money over Venda, giving 0.7585, 0.5 and 1.8
                    // for Venda 10. vrPMZ adds them to the cost and the fixed DespOper: 6 + 0 +
                    // 0.7585 + 0.5 + 1.8, about 9.06.
                    impPISCOFINS = Convert.ToDouble(Venda) * impPISCOFINS / 100;

                    despOperacional = Convert.ToDouble(Venda) * (despOperacional + DespOperPerc) / 100;

                    impICMS = Convert.ToDouble(Venda) * impICMS / 100;

                    vrPMZ = EvneNex.Util.Moeda(compra + Convert.ToDecimal(DespOper) + Convert.ToDecimal(impPISCOFINS) + Convert.ToDecimal(despOperacional) + Convert.ToDecimal(impICMS), 2);
                }
                else if (metodoCalcMargem == "2")
                {
                    // Method 2 uses the purchase price without taxes or expenses. A zero cost or
                    // zero sale returns 0 before vrPMZ is set.
                    if (compra == -1)
                        compra = Convert.ToDecimal(EvneNex.DB.DBHelper.LerNome("es1", string.Format("es1_cod = {0} and es1_empresa = {1}", codProd, codEmpresa), "es1_prcompra", "N"));

                    if (compra == 0)
                        return 0;

                    if (Venda == 0)
                        return 0;

                    compra = compra * Quant;
                    vrPMZ = EvneNex.Util.Moeda(compra, 2);

                    margem = Venda - compra;

                    // For example, Venda 10 and cost 8 give 20 over the sale, or 25 over the cost
                    // when bSobCompra is set.
                    if (!bSobCompra)
                        margem = EvneNex.Util.Moeda((margem / Venda) * 100, 2);

                    if (bSobCompra)
                        margem = EvneNex.Util.Moeda((margem / compra) * 100, 2);
                }

                return margem;
            }
            catch (System.Exception ex__)
            {
                throw;
            }
        }

        public static double cNum(object valor_)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(valor_?.ToString() ?? ""))
                    return 0;

                return Convert.ToDouble(valor_);
            }
            catch (Exception)
            {
                throw;
            }
        }
    }    
}
