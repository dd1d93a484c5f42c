/*
 * Loads the integration settings from the single row of scanntech_config into this object when it
 * is constructed, after first creating the scanntech_envios_log table and the versaopdv and
 * log_envio columns where they are absent. The constructor only delegates to CarregaConfiguracao,
 * so a database error is logged there and then surfaces from the constructor itself. Once the row
 * is read, the stored PDV version is compared with the highest ver_pdvdll in cadecf_dados and
 * written back when they differ, keeping the object and the table in step.
 */
using EvneNex.DB;
using System;
using System.Data;
using System.Data.Common;
using System.Reflection;

namespace MideZo.Model.Scanntech
{
    public class ScanntechConfig
    {
        public long CodigoEmpresa { get; set; }
        public string Usuario { get; set; }
        public string Senha { get; set; }
        public string BaseUrl { get; set; }
        public string VersaoApi { get; set; }
        public int TimeOut { get; set; }
        public int QuantidadeVendas { get; set; }
        public int QuantidadeTentativasVendas { get; set; }
        public int LimiteDiasEnvio { get; set; }
        public int EstoquesHabilitado { get; set; }
        public int ApiPrecosHabilitado { get; set; }
        public string VersaoPDV { get; set; }
        /// <summary>
        /// Integer flags read straight from the table; a Log_Envio of 1 makes
        /// ScanntechVenda.Transmitir write every send into scanntech_envios_log.
        /// </summary>
        public int Log_Envio { get; set; }

        /// <summary>
        /// An integracaoStock of 1 reads the usuario_stock and senha_stock columns into Usuario and
        /// Senha; 0 and any other value read usuario and senha.
        /// </summary>
        public ScanntechConfig(int integracaoStock = 0)
        {
            try
            {
                CarregaConfiguracao(integracaoStock);
            }
            catch (Exception)
            {
                throw;
            }
        }

        void CarregaConfiguracao(int integracaoStock)
        {
            try
            {
                // The DDL statements, the settings query and the version update all run on this
                // one connection, which is disposed when the block ends.
                using (var connection = LinearMonitorCommons.DB.DBHelper.ConexaoBD(LinearMonitorCommons.DB.DBHelper.BancoConexao.velrivel))
                {
                    // Creating the log table here gives the positional insert in
                    // ScanntechVenda.Transmitir a target, so its column order (id, id_venda,
                    // cupom, data, caixa, loja, tipo, datahora, json, response) must stay in step
                    // with the values list there.
                    if (!LinearMonitorCommons.DB.DBHelper.TabelaExistente("scanntech_envios_log"))
                    {
                        DBHelper.ExecutaInstrucaoSQL("create table if not exists scanntech_envios_log (" +
                                                     "id int(10) not null auto_increment, " +
                                                     "id_venda int(11) not null default 0, " +
                                                     "cupom varchar(10) not null default '', " +
                                                     "data date, " +
                                                     "caixa varchar(3) not null default '', " +
                                                     "loja smallint(3) not null default 0, " +
                                                     "tipo smallint(1) not null default 0, " +
                                                     "datahora datetime, "+
                                                     "json longtext, "+
                                                     "response smallint(3) not null default 0, "+
                                                     "primary key(id)) engine=" + EvneNex.Repositorio.Ini.Engine,
                                                     false, connection);
                    }

                    // The select below names versaopdv and log_envio, so on a schema lacking them
                    // it would fail unless these columns are added first.
                    if (!DBHelper.ExisteCampoTabela("scanntech_config", "versaopdv"))
                    {
                        DBHelper.ExecutaInstrucaoSQL("alter table scanntech_config add versaopdv varchar(20) not null default ''", false, connection);
                    }

                    if (!DBHelper.ExisteCampoTabela("scanntech_config", "log_envio"))
                    {
                        DBHelper.ExecutaInstrucaoSQL("alter table scanntech_config add log_envio smallint(1) not null default 0", false, connection);
                    }

                    var versaoPDV = DBHelper.LerNome("cadecf_dados", null, "max(ver_pdvdll)", "C", "versaopdv", "");

                    string campoUsuario = "usuario";
                    string campoSenha = "senha";

                    if (integracaoStock == 1)
                    {
                        campoUsuario = "usuario_stock";
                        campoSenha = "senha_stock";
                    }

                    // The aliases keep the result column names usuario and senha whichever pair of
                    // columns was chosen, so the mapping below stays the same.
                    using (var reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader("select codigo_empresa, "+campoUsuario+" as usuario, "+campoSenha+" as senha, base_url, versao_api, time_out, quantidade_vendas,quantidade_tentativas_vendas, limite_dias_envio, estoque_habilitado, api_precos_habilitado, versaopdv, log_envio from scanntech_config", connection))
                    {
                        // Only the first row is read. With an empty table every property keeps its
                        // default and VersaoPDV stays null, so the update below still runs, unless
                        // versaoPDV is null too, and changes no row.
                        if (DBHelper.HasRow(reader))
                        {
                            if (reader.Read())
                            {
                                CodigoEmpresa = reader.GetInt32(reader.GetOrdinal("codigo_empresa"));
                                Senha = reader.GetString(reader.GetOrdinal("senha"));
                                Usuario = reader.GetString(reader.GetOrdinal("usuario"));
                                BaseUrl = reader.GetString(reader.GetOrdinal("base_url"));
                                VersaoApi = reader.GetString(reader.GetOrdinal("versao_api"));
                                TimeOut = reader.GetInt32(reader.GetOrdinal("time_out"));
                                QuantidadeVendas = reader.GetInt32(reader.GetOrdinal("quantidade_vendas"));
                                QuantidadeTentativasVendas = reader.GetInt32(reader.GetOrdinal("quantidade_tentativas_vendas"));
                                LimiteDiasEnvio = reader.GetInt32(reader.GetOrdinal("limite_dias_envio"));
                                EstoquesHabilitado = reader.GetInt32(reader.GetOrdinal("estoque_habilitado"));
                                ApiPrecosHabilitado = reader.GetInt32(reader.GetOrdinal("api_precos_habilitado"));
                                VersaoPDV = reader.GetString(reader.GetOrdinal("versaopdv"));
                                Log_Envio = reader.GetInt32(reader.GetOrdinal("log_envio"));
                            }
                        }
                    }

                    // The update has no where clause, so every row of scanntech_config receives
                    // the version.
                    if (VersaoPDV != versaoPDV)
                    {
                        VersaoPDV = versaoPDV;
                        DBHelper.ExecutaInstrucaoSQL("update scanntech_config set versaopdv = '" + versaoPDV + "'", false, connection);
                    }
                }
            }
            catch (Exception e)
            {
                DBHelper.TrataErroLog(e, MethodBase.GetCurrentMethod());
                throw;
            }
        }
    }
}
