using System;
using System.Linq;
using System.ServiceProcess;
using System.Threading;

namespace MideZo
{
    public partial class Monitor
    {
        /// <summary>
        /// Under the service manager the service runs as is. In a console (or with "console" as an
        /// argument) the same start runs through TesteMonitor and lasts until Ctrl+C or the end of
        /// the standard input, then takes the stop path.
        /// </summary>
        static void Main(string[] args)
        {
            if (!Environment.UserInteractive && !args.Contains("console", StringComparer.OrdinalIgnoreCase))
            {
                ServiceBase.Run(new Monitor());
                return;
            }

            // Discovery scans the loaded assemblies: the jobs live in this one and in MideZo.Core.
            typeof(MideZo.Core.Modules.Processamentos.BaseProcessamento).Assembly.GetTypes();

            var monitor = new Monitor();
            var parar = new ManualResetEvent(false);
            Console.CancelKeyPress += (s, e) => { e.Cancel = true; parar.Set(); };
            new Thread(() => { while (Console.In.ReadLine() != null) { } parar.Set(); }) { IsBackground = true }.Start();

            monitor.TesteMonitor();
            Console.WriteLine($"{monitor.ServiceName} em execução; Ctrl+C ou fim da entrada para parar.");
            parar.WaitOne();
            monitor.OnStop();
        }
    }
}
