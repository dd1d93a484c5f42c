/*
 * Reads and writes the transport web-service settings kept in the wstransportador_configuracoes
 * table. Loading fills a ConfiguracaoTransportador from a query. Saving writes the same three
 * values back under id 1 and logs a failure instead of throwing.
 */
using RenveLio.Entities;
using MySql.Data.MySqlClient;
using System;
using System.Data;
using System.Linq;
using EvneNex;
using EvneNex.DB;

namespace EvneNex.Model
{
    public class ConfiguradorTransportador
    {
        public static ConfiguracaoTransportador CarregarConfiguracoes()
        {
            var configTransportador = new ConfiguracaoTransportador();
            // The loop reads columns 0 and 2 by position, so the select list must keep the order
            // habilitado, identificador, habilitar_todos_pdvs.
            string sql = "select habilitado, identificador, habilitar_todos_pdvs from wstransportador_configuracoes";
            using (var cn = DBHelper.ConexaoBD(BancoConexao.velrivel))
            {
                using (var reader = DBHelper.RecuperaReader(sql, cn))
                {
                    // Each row overwrites the same object, so when there are several rows the last
                    // one wins. When there are none, the defaults of a new
                    // ConfiguracaoTransportador are returned.
                    while (reader.Read())
                    {
                        configTransportador.Habilitado = reader.GetBoolean(0);
                        configTransportador.Identificador = reader["identificador"].ToString();
                        configTransportador.HabilitarTodosPdvs = reader.GetBoolean(2);
                    }
                    return configTransportador;
                }
            }
        }
        public static bool SalvarConfiguracoes(ConfiguracaoTransportador configuracao)
        {
            try
            {
                // Booleans are written as 0 or 1, and a null identifier is stored as an empty
                // string, escaped before it is spliced into the SQL. The fixed id 1 lets REPLACE
                // overwrite the row with that id rather than add another, if id is the table's
                // key.
                return BaseModel.ExecutaQuery("replace into wstransportador_configuracoes (id, habilitado,identificador,habilitar_todos_pdvs) values(1," +
                   $"{Convert.ToInt32(configuracao.Habilitado)}," +
                    "'" + MySqlHelper.EscapeString(configuracao.Identificador ?? string.Empty) + "'," +
                    $"{Convert.ToInt32(configuracao.HabilitarTodosPdvs)})");
            }
            catch (Exception ex)
            {
                // Any exception from the query call is logged under the WSlinear log type and
                // turned into a false result.
                Util.CriarLog("Erro ao salvar configurações do Linear Transportador: " + ex.Message, "ConfiguracoesTransportador", "Salvar", false, true, false, false, TipoLog.WSlinear);
                return false;
            }
        }
    }
}
