/*
 * A plain holder of public fields for one web-service setup: an enabled flag, a base URL, a port
 * flag and a host address.
 */
using System;

namespace EvneNex.Model
{
    public class ConfigWSLinear
    {
        public bool Habilitado;
        public string base_url;
        public bool PortaLiberada;
        public String HostAddress;
    }
}
