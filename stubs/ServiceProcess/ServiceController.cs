// Stand-in for System.ServiceProcess.ServiceController (Windows service control manager), which
// Mono leaves unimplemented. Written from the callers in LinearMonitorUI. A service is the
// key HKLM\SYSTEM\CurrentControlSet\Services\<name> of Mono's registry holding ImagePath (as on
// Windows); starting it runs that program and keeps its process id in the key, stopping it ends
// that process.
using System.Diagnostics;
using System.Linq;
using Microsoft.Win32;

namespace System.ServiceProcess
{
    public enum ServiceControllerStatus
    {
        Stopped = 1,
        StartPending = 2,
        StopPending = 3,
        Running = 4,
        ContinuePending = 5,
        PausePending = 6,
        Paused = 7
    }

    public class ServiceController : IDisposable
    {
        private const string Servicos = @"SYSTEM\CurrentControlSet\Services";

        public ServiceController(string name)
        {
            ServiceName = name;
        }

        public string ServiceName { get; }

        public static ServiceController[] GetServices()
        {
            using (RegistryKey servicos = Registry.LocalMachine.OpenSubKey(Servicos))
                return servicos == null ? new ServiceController[0] : servicos.GetSubKeyNames()
                    .Where(nome => { using (var k = servicos.OpenSubKey(nome)) return k?.GetValue("ImagePath") != null; })
                    .Select(nome => new ServiceController(NomeServico(servicos, nome))).ToArray();
        }

        // Mono's registry keeps key names in lower case: the name with its case is the
        // DisplayName written when the service was registered.
        private static string NomeServico(RegistryKey servicos, string chave)
        {
            using (RegistryKey k = servicos.OpenSubKey(chave))
            {
                string nome = k.GetValue("DisplayName") as string;
                return nome != null && string.Equals(nome, chave, StringComparison.OrdinalIgnoreCase) ? nome : chave;
            }
        }

        private RegistryKey Chave(bool gravar = false)
        {
            RegistryKey chave = Registry.LocalMachine.OpenSubKey(Servicos + @"\" + ServiceName, gravar);
            if (chave == null || chave.GetValue("ImagePath") == null)
            {
                chave?.Dispose();
                throw new InvalidOperationException(string.Format("Service {0} was not found on computer '.'.", ServiceName));
            }
            return chave;
        }

        private Process ProcessoServico()
        {
            using (RegistryKey chave = Chave())
            {
                object pid = chave.GetValue("ProcessId");
                if (pid == null)
                    return null;
                try
                {
                    Process processo = Process.GetProcessById(Convert.ToInt32(pid));
                    return processo.HasExited ? null : processo;
                }
                catch (ArgumentException)
                {
                    return null;
                }
            }
        }

        public ServiceControllerStatus Status
        {
            get { return ProcessoServico() != null ? ServiceControllerStatus.Running : ServiceControllerStatus.Stopped; }
        }

        public void Start()
        {
            if (ProcessoServico() != null)
                throw new InvalidOperationException(string.Format("An instance of the service {0} is already running.", ServiceName));

            using (RegistryKey chave = Chave(true))
            {
                string executavel = chave.GetValue("ImagePath").ToString().Trim('"');
                ProcessStartInfo inicio = Environment.OSVersion.Platform == PlatformID.Unix && executavel.EndsWith(".exe", StringComparison.OrdinalIgnoreCase)
                    ? new ProcessStartInfo("mono", "\"" + executavel + "\"")
                    : new ProcessStartInfo(executavel);
                inicio.UseShellExecute = false;
                chave.SetValue("ProcessId", Process.Start(inicio).Id);
            }
        }

        public void Stop()
        {
            Process processo = ProcessoServico();
            if (processo == null)
                throw new InvalidOperationException(string.Format("Cannot stop {0} service on computer '.'.", ServiceName));
            processo.Kill();
            processo.WaitForExit();
            using (RegistryKey chave = Chave(true))
                chave.DeleteValue("ProcessId", false);
        }

        public void WaitForStatus(ServiceControllerStatus desiredStatus)
        {
            while (Status != desiredStatus)
                Threading.Thread.Sleep(250);
        }

        public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout)
        {
            DateTime limite = DateTime.UtcNow + timeout;
            while (Status != desiredStatus)
            {
                if (DateTime.UtcNow >= limite)
                    throw new TimeoutException("Time out has expired and the operation has not been completed.");
                Threading.Thread.Sleep(250);
            }
        }

        public void Dispose()
        {
        }
    }

    public class TimeoutException : SystemException
    {
        public TimeoutException(string message) : base(message) { }
    }
}
