/*
 * Opens a TCP port in Windows Firewall through the HNetCfg COM objects. AbrirPortaFirewall first
 * calls RemoverRegraFirewall with the same name, so repeated calls replace earlier rules instead
 * of piling up duplicates, then adds the port to the current profile's globally open ports.
 */
using NetFwTypeLib;
using System;
using EvneNex.Model;

namespace EvneNex.Services
{
    internal class FirewallService
    {
        const string CLSID_FIREWALL_MANAGER = "{304CE942-6E39-40D8-943A-B913C40C9CD4}";
        const string PROGID_OPEN_PORT = "HNetCfg.FWOpenPort";

        private INetFwMgr GetFirewallManager()
        {
            Type objectType = Type.GetTypeFromCLSID(new Guid(CLSID_FIREWALL_MANAGER));
            return Activator.CreateInstance(objectType) as INetFwMgr;
        }
        public bool AbrirPortaFirewall(string descricao, int porta)
        {
            // In cloud mode the firewall is left untouched and success is reported.
            if (Repositorio.Ini.LinearCloud)
            {
                return true;
            }
            RemoverRegraFirewall(descricao);

            // create an instance of the Firewall object
            Type tNetFwOpenPort = Type.GetTypeFromProgID(PROGID_OPEN_PORT);
            INetFwOpenPort port = Activator.CreateInstance(tNetFwOpenPort) as INetFwOpenPort;

            // Set the port properties
            port.Name = descricao;
            port.Port = porta;
            // The rule accepts TCP from any address scope over either IP version.
            port.Scope = NET_FW_SCOPE_.NET_FW_SCOPE_ALL;
            port.Protocol = NET_FW_IP_PROTOCOL_.NET_FW_IP_PROTOCOL_TCP;
            port.IpVersion = NET_FW_IP_VERSION_.NET_FW_IP_VERSION_ANY;

            var firewallManager = this.GetFirewallManager();

            // Opens the port
            try
            {
                // Only this call is guarded, so failures while creating the COM objects above
                // propagate to the caller.
                firewallManager.LocalPolicy.CurrentProfile.GloballyOpenPorts.Add(port);
            }
            catch (Exception e)
            {
                Util.CriarLog("Erro ao libearar a porta '" +  port + "' do Firewall: " + e.Message, "", "", false, false, false, false, TipoLog.WSlinear);
                return false;
            }
            return true;
        }
        void RemoverRegraFirewall(string nomeRegra)
        {
            try
            {
                var tNetFwRule = Type.GetTypeFromProgID("HNetCfg.FwPolicy2");
                INetFwPolicy2 port = (INetFwPolicy2)Activator.CreateInstance(tNetFwRule);

                var currentProfiles = port.CurrentProfileTypes;

                foreach (INetFwRule item in port.Rules)
                {
                    // Matching is by substring, so removing "WSLinear" also deletes any rule whose
                    // name merely contains it; removal goes through a fresh policy instance rather
                    // than the one being enumerated.
                    if (item.Name.IndexOf(nomeRegra) != -1)
                        ((INetFwPolicy2)Activator.CreateInstance(tNetFwRule)).Rules.Remove(item.Name);
                }
            }
            catch
            {
                // Errors are only logged, so AbrirPortaFirewall still goes on to add the port.
                Util.CriarLog("Erro ao remover a regra '" + nomeRegra + "' do Firewall", "", "", false, false, false, false, TipoLog.WSlinear);
            }
        }
    }
}
