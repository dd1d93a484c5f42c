// Stand-in for WMI (System.Management), which Mono leaves unimplemented. Written from the callers
// in 014_LinearMonitorUI: it serves the Win32_Service class only, from the service keys of Mono's
// registry (HKLM\SYSTEM\CurrentControlSet\Services\<name>, account in ObjectName as on Windows),
// and its Change method, of which the service account (StartName) is kept.
using System.Collections;
using System.Collections.Generic;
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
        private readonly List<ManagementObject> objetos;

        internal ManagementObjectCollection(List<ManagementObject> objetos) { this.objetos = objetos; }

        public int Count => objetos.Count;

        public IEnumerator GetEnumerator() => objetos.GetEnumerator();

        public void Dispose() { }
    }

    public class ManagementObjectSearcher : IDisposable
    {
        private readonly SelectQuery consulta;

        public ManagementObjectSearcher(SelectQuery query) { consulta = query; }

        /// <summary>
        /// Answers "select ... from Win32_Service [where name = '...']".
        /// </summary>
        public ManagementObjectCollection Get()
        {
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
}
