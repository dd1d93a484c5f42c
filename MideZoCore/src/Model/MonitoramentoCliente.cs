/*
 * Collects a monitoring snapshot of a customer installation and shapes it for serialization. The
 * MonitoramentoCliente constructor fills an AmbienteCliente with the CNPJ, the collection time,
 * consolidated error logs, server hardware data and a list of application reports. Each
 * application report from MontaLista carries sections (ApplicativoSecao) that run a SQL query and
 * keep column names plus rows of string values, serialized as JSON text into Secoes. Server data
 * comes from the drive holding the MySQL data directory and from ComputerInfo. Database errors
 * inside a section are stored in that section rather than thrown, while other errors propagate up
 * to MontaLista, which keeps the reports built so far.
 */
using LinearMonitorCommons.DB;
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Runtime.Serialization;

namespace MideZo.Core.Model
{
    [DataContract]
    internal class MonitoramentoCliente
    {
        [DataMember(Name = "customer_monitoring")]
        public AmbienteCliente Ambiente { get; set; }

        /// <summary>
        /// Each step queries the database or the machine, so constructing this object runs the
        /// whole collection; an exception in the CNPJ, log or server steps escapes the constructor,
        /// while MontaLista catches its own.
        /// </summary>
        public MonitoramentoCliente()
        {
            Ambiente = new AmbienteCliente();
            Ambiente.Cnpj = DBHelper.RecuperaCnpj();
            // Formatted with the current culture's default date format, so the text depends on the
            // machine's settings.
            Ambiente.DataColeta = System.DateTime.Now.ToString();
            Ambiente.LogErros = LinearMonitorCommons.Model.LogErro.Consolidados();
            Ambiente.MonitoramentoServidor = MonitoramentoClienteServidor.Informacoes();
            Ambiente.Aplicativos = MonitoramentoClienteAplicativo.MontaLista();
        }
    }

    [DataContract]
    internal class AmbienteCliente
    {
        [DataMember(Name = "customer_cnpj")]
        public string Cnpj { get; set; }

        [DataMember(Name = "collected_at")]
        public string DataColeta { get; set; }

        /// <summary>
        /// A public field rather than a property, but DataMember still includes it in
        /// serialization.
        /// </summary>
        [DataMember(Name = "bugs_attributes")]
        public List<LinearMonitorCommons.Model.LogErro> LogErros;

        [DataMember(Name = "server_attributes")]
        public MonitoramentoClienteServidor MonitoramentoServidor { get; set; }

        [DataMember(Name = "applications_attributes")]
        public List<MonitoramentoClienteAplicativo> Aplicativos { get; set; }
    }

    [DataContract]
    public class MonitoramentoClienteAplicativo
    {
        /// <summary>
        /// These constants are the solution_id values sent for each application.
        /// </summary>
        private const int DORVATRO = 1;
        private const int LINEAR_MONITOR = 6;
        private const int MYSQL = 7;
        private const int WS_LINEAR = 16;

        [DataMember(Name = "solution_id")]
        public int Id { get; set; }

        [DataMember(Name = "name")]
        public string Nome { get; set; }

        [DataMember(Name = "version")]
        public string Versao { get; set; }

        [DataMember(Name = "sections")]
        public string Secoes { get; set; }

        [DataMember(Name = "last_execution")]
        public string UltimaExecucao { get; set; }

        [DataMember(Name = "updtime")]
        public string Uptime { get; set; }

        /// <summary>
        /// Builds the four reports in a fixed order. If one throws, the catch returns the reports
        /// already added and leaves out the later ones; a failure in MySql, for example, leaves
        /// only Dorvatro and LinearMonitor.
        /// </summary>
        public static List<MonitoramentoClienteAplicativo> MontaLista()
        {
            var retorno = new List<MonitoramentoClienteAplicativo>();

            try
            {
                retorno.Add(Dorvatro());
                retorno.Add(LinearMonitor());
                retorno.Add(MySql());
                retorno.Add(WSLinear());
            }
            catch { return retorno; }

            return retorno;
        }

        private static MonitoramentoClienteAplicativo MySql()
        {
            var retorno = new MonitoramentoClienteAplicativo();

            try
            {
                retorno.Id = MYSQL;
                retorno.Nome = "MySql";
                retorno.Versao = LinearMonitorCommons.Helper.RecuperaVersaoMySQL();
                retorno.UltimaExecucao = System.DateTime.Now.ToString();
                // Uptime is measured from Helper.DataHoraStart, the same start time LinearMonitor
                // uses, and is written in TimeSpan's default text form.
                retorno.Uptime = (DateTime.Now - LinearMonitorCommons.Helper.DataHoraStart).ToString();

                var lstApp = new List<ApplicativoSecao>();
                lstApp.Add(MySqlUsuarios());
                lstApp.Add(MySqlBancos());

                // Sections are stored as one JSON string, so Secoes is serialized as text and not
                // as nested objects.
                retorno.Secoes = BaseModel.ToJson(lstApp);
            }
            catch (Exception) { throw; }

            return retorno;
        }

        private static MonitoramentoClienteAplicativo Dorvatro()
        {
            var retorno = new MonitoramentoClienteAplicativo();

            try
            {
                var lstApp = new List<ApplicativoSecao>();

                retorno.Id = DORVATRO;
                retorno.Nome = "DorvaTro";
                retorno.Versao = LinearMonitorCommons.Helper.RecuperaDescricao("versao", "versao_completa");

                lstApp.Add(VelriVelEmpresas());
                lstApp.Add(VelriVelParametros());
                lstApp.Add(VelriVelLogAcesso());
                lstApp.Add(VelriVelCadEcf());
                lstApp.Add(VelriVelCadEcf_Dados());

                retorno.Secoes = BaseModel.ToJson(lstApp);
            }
            catch (Exception) { throw; }

            return retorno;
        }

        private static MonitoramentoClienteAplicativo WSLinear()
        {
            var retorno = new MonitoramentoClienteAplicativo();

            try
            {
                var lstApp = new List<ApplicativoSecao>();

                retorno.Id = WS_LINEAR;
                retorno.Nome = "WSLinear";

                // When RecuperaDados returns null, only Id and Nome are filled, and Versao,
                // Uptime, UltimaExecucao and Secoes stay null.
                var mon = MideZo.Core.Model.WSLinear.MonitoramentoWSLinear.RecuperaDados();

                if (mon != null)
                {
                    retorno.Versao = mon.VersaoApp;
                    retorno.Uptime = string.Format("{0} horas.", mon.HorasEmExecucao);
                    retorno.UltimaExecucao = mon.DataHoraUltimaNfceProcessada == null ? "" : mon.DataHoraUltimaNfceProcessada.ToString();

                    // The value returned by RecuperaLogsPeriodo is used as the table name in the
                    // FROM clause of VelriVelWsLinear, covering the last 25 days.
                    lstApp.Add(VelriVelWsLinear(Nfce.RecuperaLogsPeriodo(System.DateTime.Now.AddDays(-25), DateTime.Now)));

                    retorno.Secoes = BaseModel.ToJson(lstApp);
                }
            }
            catch (Exception) { throw; }

            return retorno;
        }

        private static MonitoramentoClienteAplicativo LinearMonitor()
        {
            var retorno = new MonitoramentoClienteAplicativo();

            try
            {
                retorno.Id = LINEAR_MONITOR;
                retorno.Nome = EvneNex.DB.DBHelper.RecuperaNomeServicoMonitor();
                // GetEntryAssembly returns null when the process was started from unmanaged code,
                // and the version is then reported as "999".
                retorno.Versao = (System.Reflection.Assembly.GetEntryAssembly() == null) ? "999" : System.Reflection.Assembly.GetEntryAssembly().GetName().Version.ToString();
                retorno.UltimaExecucao = System.DateTime.Now.ToString();
                retorno.Uptime = (DateTime.Now - LinearMonitorCommons.Helper.DataHoraStart).ToString();

                var lstApp = new List<ApplicativoSecao>();
                lstApp.Add(LinearMonitorProcessamentos());
                // The Scanntech section is added only when the SCANNTECH_HABILITADO parameter is
                // above zero.
                if (LinearMonitorCommons.Helper.RecuperarParametro<int>("SCANNTECH_HABILITADO") > 0)
                    lstApp.Add(LinearMonitorScanntech());

                retorno.Secoes = BaseModel.ToJson(lstApp);
            }
            catch (Exception) { throw; }

            return retorno;
        }

        /// <summary>
        /// Montar catches database errors itself, so a failing query yields a section that
        /// describes the error instead of throwing.
        /// </summary>
        private static ApplicativoSecao VelriVelEmpresas()
        {
            try
            {
                var appSecao = new ApplicativoSecao("Empresas Cadastradas");

                var query = "select emp_codigo as 'Codigo',emp_razao as 'Razao Social',emp_fantasia as 'Nome Fantasia',emp_cgc as 'CNPJ',emp_datacad as 'Data Cadastro' from empresa";

                appSecao.Montar(query);

                return appSecao;
            }
            catch (Exception) { throw; }
        }

        private static ApplicativoSecao VelriVelParametros()
        {
            try
            {
                var appSecao = new ApplicativoSecao("Parâmetros");

                var query = "select pr_chave as nome, empresa, pr_valor as valor from parametro where controle = 0;";

                appSecao.Montar(query);

                return appSecao;
            }
            catch (Exception) { throw; }
        }

        private static ApplicativoSecao VelriVelLogAcesso()
        {
            try
            {
                var appSecao = new ApplicativoSecao("Log Acesso");

                // Counts accesses per access and type pair with the latest date, sorted by count
                // in ascending order so the most frequent come last.
                var query = "select count(acesso) as quant_acessos, acesso, max(data) as ultimo_acesso, tipo";
                    query += " from logacesso";
                    query += " group by acesso, tipo";
                    query += " order by quant_acessos";

                appSecao.Montar(query);

                return appSecao;
            }
            catch (Exception) { throw; }
        }

        private static ApplicativoSecao VelriVelCadEcf()
        {
            try
            {
                var appSecao = new ApplicativoSecao("Cadastro de ECF");

                var query = "select caixa, marca, serie, filial, md5Ok, nfce_serie, ecf_cessado as uso_cessado from cadecf order by caixa, filial";

                appSecao.Montar(query);

                return appSecao;
            }
            catch (Exception) { throw; }
        }

        private static ApplicativoSecao VelriVelCadEcf_Dados()
        {
            try
            {
                var appSecao = new ApplicativoSecao("Dados do ZenbeZo");

                // The join keeps, for each store and terminal, only the rows with the latest
                // dt_atualizacao, and the group by then leaves one row per caixa and filial.
                var query = "select a.num_ecf as caixa, a.num_loja as filial, ver_driverdll as versao_driverDLL, ver_pdvdll as versao_pdvDLL, ver_linxtefdll as versao_linxtefDLL, ver_nfcedll as versao_nfceDLL, ver_clisitefdll as versao_clisitefDLL";
                    query += " from cadecf_dados a";
                    query += " inner join (select num_loja, num_ecf, max(dt_atualizacao) as dt_atualizacao from cadecf_dados group by num_loja, num_ecf) b on a.num_loja = b.num_loja and a.num_ecf = b.num_ecf and a.dt_atualizacao = b.dt_atualizacao";
                    query += " group by caixa, filial";
                    query += " order by a.num_ecf, a.num_loja";

                appSecao.Montar(query);

                return appSecao;
            }
            catch (Exception) { throw; }
        }

        private static ApplicativoSecao VelriVelWsLinear(string tabela)
        {
            try
            {
                var appSecao = new ApplicativoSecao("Dados NFCe em Contingência");

                // Sums totalnfce per terminal and store from the table whose name is passed in.
                var query = "select ws.caixa, ws.loja, sum(ws.totalnfce) as total_nfce_contingencia";
                    query += string.Format(" from {0} ws", tabela);
                    query += " group by ws.caixa, ws.loja";

                appSecao.Montar(query);

                return appSecao;
            }
            catch (Exception) { throw; }
        }

        private static ApplicativoSecao LinearMonitorProcessamentos()
        {
            try
            {
                var appSecao = new ApplicativoSecao("Processamentos");

                // MySQL IF turns the possui_erro and habilitado flags into SIM or NÃO for display.
                var query = "select id_processamento as 'Codigo',descricao as 'Descricao',periodicidade as 'Periodicidade', data_hora_ultima_execucao as 'Data/Hora Ultima Execucao',";
                    query += "data_proxima_execucao as 'Data Proxima Execucao',hora_prevista_execucao as 'Hora Prevista Execucao',";
                    query += "IF(possui_erro,'SIM','NÃO') as 'Possui Erro',";
                    query += "data_hora_erro as 'Data Hora Erro',msg as Mensagem,IF(habilitado=1,'SIM','NÃO') as 'Habilitado'";
                    query += "from monitor_processamentos order by id_processamento";

                appSecao.Montar(query);

                return appSecao;
            }
            catch (Exception) { throw; }
        }

        /// <summary>
        /// Each query's columns and rows are appended to the same section, so both result sets
        /// share one column list, and an error in a later query clears what earlier ones added.
        /// </summary>
        private static ApplicativoSecao LinearMonitorScanntech()
        {
            try
            {
                var appSecao = new ApplicativoSecao("Scanntech");

                using (var mysqlCon = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    var queries = new List<string>();
                    // Counts error rows per integration entity and labels entidade_integracao
                    // values 1–4; any other value has no CASE branch, so the label is NULL and so
                    // is the concatenated description.
                    queries.Add("select 'ERRO' as Ocorrencia,'Produto' as Tipo_Integracao,concat(count(id),' registros estão com erros na integração de ',case entidade_integracao when 1 then 'Produto' when 2 then 'Código Barras' when 3 then 'Preços' when 4 then 'Promoção' end ) as Descricao from scanntech_produto_logs where codigo_erro > 0 group by entidade_integracao");
                    // Lists up to 30 sales log rows with a failed transmission and builds HTML
                    // text from the error messages.
                    queries.Add("select 'ERRO' as Ocorrencia,'Vendas' as Tipo_Integracao,if(venda_transmitida = 2,concat('<strong>Ero Envio Venda</strong>',msg_erro_venda,'<br>'),if(fechamento_promocao_transmitido = 2 or fechamento_diario_transmitido = 2,concat('<strong>Erro Fechamento Promocao</strong>',msg_erro_promocao,'<br>','<strong>Erro Fechamento Diário</strong>',msg_erro_diario,'<br>'),'')) as Descricao from scanntech_venda_logs where venda_transmitida = 2 or fechamento_promocao_transmitido = 2 or fechamento_diario_transmitido = 2 limit 30");

                    foreach (var query in queries)
                    {
                        appSecao.Montar(query);
                    }
                }
                return appSecao;
            }
            catch (Exception) { throw; }
        }

        /// <summary>
        /// Gets the connection through the EvneNex helper and passes it to Montar, which disposes
        /// it when done.
        /// </summary>
        private static ApplicativoSecao MySqlUsuarios()
        {
            try
            {
                var appSecao = new ApplicativoSecao("Usuários");

                var query = "select host, user from user;";

                using (var mysqlCon = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
                {
                    appSecao.Montar(query, mysqlCon);

                    return appSecao;
                }
            }
            catch (Exception) { throw; }
        }

        private static ApplicativoSecao MySqlBancos()
        {
            try
            {
                var appSecao = new ApplicativoSecao("Bancos de Dados");

                // SHOW DATABASES lists the databases that the connection's account is allowed to
                // see.
                var query = "show databases";

                using (var mysqlCon = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
                {
                    appSecao.Montar(query, mysqlCon);
                }

                return appSecao;
            }
            catch (Exception) { throw; }
        }
    }

    /// <summary>
    /// A named result table: Colunas holds column names and Valores holds one object[] per row, and
    /// each Montar call appends to both.
    /// </summary>
    [DataContract]
    public class ApplicativoSecao
    {
        [DataMember(Name = "name")]
        public string Nome { get; set; }

        [DataMember(Name = "columns")]
        public List<string> Colunas = new List<string>();

        [DataMember(Name = "column_values")]
        public List<object> Valores = new List<object>();

        public ApplicativoSecao(string nome)
        {
            Nome = nome;
        }

        /// <summary>
        /// The connection passed in is disposed at the end of this call. When the reader has rows,
        /// the column names are recorded and each row becomes an array of strings, with NULL
        /// written as "". With no rows, a single placeholder column is added and Valores stays
        /// empty. Any exception is caught here: both lists are cleared and replaced with one column
        /// naming the kind of error and one row with the message, which is also logged.
        /// </summary>
        public void Montar(string query, IDbConnection conexao)
        {
            try
            {
                using (conexao)
                {
                    using (var dr = EvneNex.DB.DBHelper.RecuperaReader(query, conexao))
                    {
                        if (EvneNex.DB.DBHelper.HasRow(dr))
                        {
                            for (var i = 0; i < dr.FieldCount; i++)
                                Colunas.Add(dr.GetName(i));

                            while (dr.Read())
                            {
                                var colunaValor = new object[dr.FieldCount];

                                for (var j = 0; j < dr.FieldCount; j++)
                                {
                                    colunaValor[j] = dr.IsDBNull(j) ? "" : dr.GetValue(j).ToString();
                                }

                                Valores.Add(colunaValor);
                            }
                        }
                        else
                            Colunas.Add("Nenhuma informação foi encontrada");
                    }
                }
            }
            catch (Exception ex)
            {
                Valores.Clear();
                Colunas.Clear();

                // MySQL's missing-table message contains "doesn't", as in "Table ... doesn't
                // exist", and maps to "Tabela não existe"; any other message is reported as a
                // generic database error.
                if (EvneNex.DB.DBHelper.ExisteTextoString(ex.Message, "doesn't"))
                {
                    Colunas.Add("Tabela não existe");
                }
                else
                {
                    Colunas.Add("Erro_Banco_Dados"); 
                }

                var obj = new object[1];
                obj[0] = "Erro: " + ex.Message;
                Valores.Add(obj);
                EvneNex.DB.DBHelper.TrataErroLog(ex, System.Reflection.MethodBase.GetCurrentMethod());
            }
        }

        /// <summary>
        /// Opens a velrivel connection through the LinearMonitorCommons helper and delegates; the
        /// other overload handles query errors itself, so failures in getting the connection are
        /// what reach the caller here.
        /// </summary>
        public void Montar(string query)
        {
            try
            {
                using (var mysqlCon = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    Montar(query, mysqlCon);
                }
            }
            catch (Exception) { throw; }
        }
    }

    [DataContract]
    internal class MonitoramentoClienteServidor
    {
        [DataMember(Name = "server_name")]
        public string NomeServidor { get; set; }

        [DataMember(Name = "so")]
        public string SistemaOperacional { get; set; }

        [DataMember(Name = "hd_size")]
        public long TamanhoHD { get; set; }

        [DataMember(Name = "hd_free")]
        public long HDLivre { get; set; }

        [DataMember(Name = "ram_size")]
        public ulong TamanhoRam { get; set; }

        [DataMember(Name = "ram_free")]
        public ulong RamLivre { get; set; }

        [DataMember(Name = "driver_type")]
        public string DriverType { get; set; }

        /// <summary>
        /// Fills the machine name, then disk data, then RAM and OS data; an exception in any step
        /// goes to the caller.
        /// </summary>
        public static MonitoramentoClienteServidor Informacoes()
        {
            MonitoramentoClienteServidor servidor;

            try
            {
                servidor = new MonitoramentoClienteServidor();
                servidor.NomeServidor = LinearMonitorCommons.Helper.NomeMaquina();
                RecuperaInfoHD(servidor);
                RecuperaInfoRam(servidor);
            }
            catch (Exception) { throw; }

            return servidor;
        }

        /// <summary>
        /// Takes the first ready drive whose letter matches the first character of the MySQL data
        /// directory path, compared case-insensitively, and records its sizes in MiB (bytes divided
        /// by 1024 twice, so 500 GiB becomes 512000). If no drive matches, the fields keep their
        /// defaults of 0 and null.
        /// </summary>
        private static void RecuperaInfoHD(MonitoramentoClienteServidor servidor)
        {
            try
            {
                var listaHDs = System.IO.DriveInfo.GetDrives();

                foreach (var hd in listaHDs)
                {
                    var localDadosMysql = RecuperaLocalMysqlData();

                    if (hd.IsReady)
                    {
                        if (localDadosMysql[0].ToString().ToLower() == hd.Name[0].ToString().ToLower())
                        {
                            servidor.TamanhoHD = hd.TotalSize / 1024 / 1024;
                            servidor.HDLivre = hd.TotalFreeSpace / 1024 / 1024;
                            servidor.DriverType = hd.DriveType.ToString();
                            break;
                        }
                    }
                }
            }
            catch (Exception) { throw; }
        }

        /// <summary>
        /// The "value" column of the SHOW VARIABLES result holds the datadir path; "" is returned
        /// when no row comes back.
        /// </summary>
        private static string RecuperaLocalMysqlData()
        {
            string retorno = "";
            try
            {
                using (var mysqlCon = EvneNex.DB.DBHelper.ConexaoBD(EvneNex.DB.BancoConexao.velrivel))
                {
                    var query = "show variables where variable_name like 'datadir'";

                    using (var dr = EvneNex.DB.DBHelper.RecuperaReader(query, mysqlCon))
                    {
                        if (dr.Read())
                            retorno = dr.GetString(dr.GetOrdinal("value"));
                    }
                }
            }
            catch (Exception) { throw; }

            return retorno;
        }

        /// <summary>
        /// Memory figures are in MiB, and SistemaOperacional joins platform, full name and version
        /// with " | ".
        /// </summary>
        private static void RecuperaInfoRam(MonitoramentoClienteServidor servidor)
        {
            try
            {
                // Obtém informações do hardware do computador
                var cinfo = new Microsoft.VisualBasic.Devices.ComputerInfo();

                servidor.TamanhoRam = cinfo.TotalPhysicalMemory / 1024 / 1024;
                servidor.RamLivre = cinfo.AvailablePhysicalMemory / 1024 / 1024;
                servidor.SistemaOperacional = string.Format("{0} | {1} | {2}", cinfo.OSPlatform, cinfo.OSFullName, cinfo.OSVersion);
            }
            catch (Exception) { throw; }
        }
    }
}
