// Stand-in for WMI (System.Management), which Mono leaves unimplemented. Written from the callers
// in LinearMonitorUI and MideZoCore (CoreHelper). It serves:
// - Win32_Service, from the service keys of Mono's registry (HKLM\SYSTEM\CurrentControlSet\
//   Services\<name>, account in ObjectName as on Windows), and its Change method, of which the
//   service account (StartName) is kept;
// - Win32_DiskDrive, Win32_BaseBoard and Win32_Processor, with the serial numbers Linux shows
//   under /sys (a property is null where the machine shows none).
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.Win32;

namespace System.Management
{
    public class ManagementException : SystemException
    {
        public ManagementException(string message) : base(message) { }
    }

    public class ManagementPath
    {
        public ManagementPath(string path) { Path = path; }
        public string Path { get; }
    }

    public class SelectQuery
    {
        public SelectQuery(string queryString) { QueryString = queryString; }
        public string QueryString { get; }
    }

    public class InvokeMethodOptions { }

    public class ManagementBaseObject : IDisposable
    {
        protected readonly Dictionary<string, object> propriedades = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public object this[string propertyName]
        {
            get { return propriedades.TryGetValue(propertyName, out object valor) ? valor : null; }
            set { propriedades[propertyName] = value; }
        }

        public void Dispose() { }
    }

    public class ManagementObject : ManagementBaseObject
    {
        internal const string Servicos = @"SYSTEM\CurrentControlSet\Services";

        // Win32_Service.Change takes its arguments in this order.
        private static readonly string[] ParametrosChange = { "DisplayName", "PathName", "ServiceType", "ErrorControl", "StartMode", "DesktopInteract", "StartName", "StartPassword", "LoadOrderGroup", "LoadOrderGroupDependencies", "ServiceDependencies" };

        private readonly string nome;

        public ManagementObject(string path) : this(new ManagementPath(path)) { }

        public ManagementObject(ManagementPath path)
        {
            Match m = Regex.Match(path.Path, @"^\s*Win32_Service\.Name\s*=\s*['""](.*)['""]\s*$", RegexOptions.IgnoreCase);
            if (!m.Success)
                throw new ManagementException("Invalid object path " + path.Path);
            nome = m.Groups[1].Value;
            Carregar();
        }

        internal ManagementObject(string nomeServico, bool carregar)
        {
            nome = nomeServico;
            Carregar();
        }

        internal ManagementObject(IDictionary<string, object> valores)
        {
            foreach (var valor in valores)
                this[valor.Key] = valor.Value;
        }

        private void Carregar()
        {
            using (RegistryKey chave = Registry.LocalMachine.OpenSubKey(Servicos + @"\" + nome))
            {
                if (chave == null || chave.GetValue("ImagePath") == null)
                    throw new ManagementException("Not found");
                this["Name"] = nome;
                this["PathName"] = chave.GetValue("ImagePath");
                this["StartName"] = chave.GetValue("ObjectName") ?? "LocalSystem";
            }
        }

        public ManagementBaseObject GetMethodParameters(string methodName)
        {
            if (methodName != "Change")
                throw new ManagementException("Method not found: " + methodName);
            return new ManagementBaseObject();
        }

        public ManagementBaseObject InvokeMethod(string methodName, ManagementBaseObject inParameters, InvokeMethodOptions options)
        {
            GetMethodParameters(methodName);
            object conta = inParameters["StartName"];
            if (conta != null)
            {
                using (RegistryKey chave = Registry.LocalMachine.OpenSubKey(Servicos + @"\" + nome, true))
                    chave.SetValue("ObjectName", conta.ToString());
                this["StartName"] = conta;
            }
            ManagementBaseObject saida = new ManagementBaseObject();
            saida["ReturnValue"] = 0u;
            return saida;
        }

        public object InvokeMethod(string methodName, object[] args)
        {
            ManagementBaseObject entrada = GetMethodParameters(methodName);
            for (int i = 0; i < args.Length && i < ParametrosChange.Length; i++)
                entrada[ParametrosChange[i]] = args[i];
            return InvokeMethod(methodName, entrada, null)["ReturnValue"];
        }
    }

    public class ManagementObjectCollection : IEnumerable, IDisposable
    {
        private readonly List<ManagementBaseObject> objetos;

        internal ManagementObjectCollection(IEnumerable<ManagementObject> objetos) { this.objetos = objetos.Cast<ManagementBaseObject>().ToList(); }

        public int Count => objetos.Count;

        public List<ManagementBaseObject>.Enumerator GetEnumerator() => objetos.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => objetos.GetEnumerator();

        public void Dispose() { }
    }

    public class ManagementObjectSearcher : IDisposable
    {
        private readonly SelectQuery consulta;

        public ManagementObjectSearcher(SelectQuery query) { consulta = query; }

        public ManagementObjectSearcher(string queryString) : this(new SelectQuery(queryString)) { }

        /// <summary>
        /// Answers "select ... from Win32_Service [where name = '...']" and "select ... from" one of
        /// the hardware classes.
        /// </summary>
        public ManagementObjectCollection Get()
        {
            Match h = Regex.Match(consulta.QueryString, @"from\s+(\w+)\s*$", RegexOptions.IgnoreCase);
            if (h.Success && !h.Groups[1].Value.Equals("Win32_Service", StringComparison.OrdinalIgnoreCase))
                return new ManagementClass(h.Groups[1].Value).GetInstances();

            Match m = Regex.Match(consulta.QueryString, @"from\s+Win32_Service(\s+where\s+name\s*=\s*'([^']*)')?\s*$", RegexOptions.IgnoreCase);
            if (!m.Success)
                throw new ManagementException("Invalid query");

            using (RegistryKey servicos = Registry.LocalMachine.OpenSubKey(ManagementObject.Servicos))
            {
                if (servicos == null)
                    return new ManagementObjectCollection(new List<ManagementObject>());
                var nomes = servicos.GetSubKeyNames().Where(n => { using (var k = servicos.OpenSubKey(n)) return k?.GetValue("ImagePath") != null; });
                if (m.Groups[1].Success)
                    nomes = nomes.Where(n => string.Equals(n, m.Groups[2].Value, StringComparison.OrdinalIgnoreCase));
                return new ManagementObjectCollection(nomes.Select(n => new ManagementObject(n, true)).ToList());
            }
        }

        public void Dispose() { }
    }

    public class ManagementClass : IDisposable
    {
        private readonly string classe;

        public ManagementClass(string path) { classe = path; }

        private static string Ler(string arquivo)
        {
            try
            {
                string valor = File.Exists(arquivo) ? File.ReadAllText(arquivo).Trim() : "";
                return valor == "" ? null : valor;
            }
            catch (IOException) { return null; }
            catch (UnauthorizedAccessException) { return null; }
        }

        public ManagementObjectCollection GetInstances()
        {
            var instancias = new List<ManagementObject>();
            switch (classe.ToLowerInvariant())
            {
                case "win32_diskdrive":
                    // Whole disks only: loop and compressed-memory devices are no drives.
                    if (Directory.Exists("/sys/block"))
                        foreach (string disco in Directory.GetDirectories("/sys/block").Where(d => File.Exists(Path.Combine(d, "device", "type")) || Directory.Exists(Path.Combine(d, "device"))))
                            instancias.Add(new ManagementObject(new Dictionary<string, object>
                            {
                                ["Name"] = "/dev/" + Path.GetFileName(disco),
                                ["SerialNumber"] = Ler(Path.Combine(disco, "device", "serial")) ?? Ler(Path.Combine(disco, "serial"))
                            }));
                    break;
                case "win32_baseboard":
                    instancias.Add(new ManagementObject(new Dictionary<string, object> { ["SerialNumber"] = Ler("/sys/class/dmi/id/board_serial") }));
                    break;
                case "win32_processor":
                    instancias.Add(new ManagementObject(new Dictionary<string, object> { ["UniqueId"] = null, ["ProcessorId"] = null }));
                    break;
                default:
                    throw new ManagementException("Invalid class " + classe);
            }
            return new ManagementObjectCollection(instancias);
        }

        public void Dispose() { }
    }
}
