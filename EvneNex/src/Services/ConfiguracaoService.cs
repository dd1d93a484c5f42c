/*
 * Reads the web-service settings from the wslinear_configuracoes table and opens a Windows
 * Firewall TCP port for the configured address, with LiberarPortaConfiguradaFirewall loading the
 * settings first and passing their port to FirewallService.
 */
using System;
using System.Data;
using EvneNex.Model;

namespace EvneNex.Services
{
    public class ConfiguracaoService
    {
        public ConfigWSLinear CarregarConfiguracaoWS()
        {
            var configWs = new ConfigWSLinear();

            try
            {
                var dataTable =
                    BaseModel.ExecutaQueryDT("select * from wslinear_configuracoes");

                // An empty table returns the default ConfigWSLinear, and with several rows each
                // pass overwrites the same object, so the last row read wins.
                if (dataTable.Rows.Count > 0)
                {
                    foreach (DataRow dr in dataTable.Rows)
                    {
                        configWs.Habilitado = Convert.ToBoolean(dr["habilitado"]);
                        configWs.base_url = dr["base_url"].ToString();
                        configWs.PortaLiberada = Convert.ToBoolean(dr["porta_liberada_no_firewall"]);
                        configWs.HostAddress = configWs.base_url;
                    }
                }

                return configWs;
            }
            catch (Exception)
            {
                return null;
            }
        }

        public bool LiberarPortaConfiguradaFirewall()
        {
            try
            {
                var firewallService = new FirewallService();

                var wsConfig = CarregarConfiguracaoWS();
                var uri = new Uri(wsConfig.HostAddress);

                var port = uri.Port;

                return firewallService.AbrirPortaFirewall("WSLinear", port);
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
