/*
 * Checks the current process's memory once a minute and triggers garbage collection when usage
 * crosses fixed limits. StartMonitoring creates a thread-pool timer whose callback compares
 * working set and private bytes against a warning threshold and a critical threshold, logging and
 * collecting more aggressively at the higher one. The static timer and flag form shared state:
 * StartMonitoring does nothing while the flag is set, and StopMonitoring disposes the timer and
 * clears the flag so monitoring can be started again. GetMemoryInfo gives an on-demand snapshot in
 * megabytes, independent of the timer.
 */
using System;
using System.Diagnostics;
using System.Threading;
using EvneNex;

namespace DorveTo.Services
{
    /// <summary>
    /// Serviço de monitoramento de memória
    /// </summary>
    public static class MemoryMonitor
    {
        /// <summary>
        /// Held in a static field so the timer stays referenced and is not collected while
        /// monitoring runs.
        /// </summary>
        private static Timer _monitorTimer;
        /// <summary>
        /// 500 * 1024 * 1024 = 524,288,000 bytes, and the 800 MB limit is 838,860,800; both
        /// products fit in int before they are widened to long.
        /// </summary>
        private const long MEMORY_WARNING_THRESHOLD = 500 * 1024 * 1024; // 500 MB
        private const long MEMORY_CRITICAL_THRESHOLD = 800 * 1024 * 1024; // 800 MB
        private static bool _isMonitoring = false;

        /// <summary>
        /// Inicia o monitoramento de memória
        /// </summary>
        public static void StartMonitoring()
        {
            if (_isMonitoring) return;

            try
            {
                // The first check runs one minute after start, then every minute after that.
                _monitorTimer = new Timer(CheckMemory, null, TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(1));
                // The flag is set only after the timer exists, so if construction fails a later
                // call can try again.
                _isMonitoring = true;
                Util.CriarLog("Monitoramento de memória iniciado", "MemoryMonitor", "StartMonitoring");
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro ao iniciar monitoramento de memória: {ex.Message}", "MemoryMonitor", "StartMonitoring", warning: true);
            }
        }

        /// <summary>
        /// Para o monitoramento de memória
        /// </summary>
        public static void StopMonitoring()
        {
            try
            {
                // Also works when monitoring was never started, since a null timer is skipped.
                _monitorTimer?.Dispose();
                _monitorTimer = null;
                _isMonitoring = false;
                Util.CriarLog("Monitoramento de memória parado", "MemoryMonitor", "StopMonitoring");
            }
            catch (Exception ex)
            {
                Util.CriarLog($"Erro ao parar monitoramento de memória: {ex.Message}", "MemoryMonitor", "StopMonitoring", warning: true);
            }
        }

        /// <summary>
        /// Verifica o uso de memória e toma ação se necessário
        /// </summary>
        private static void CheckMemory(object state)
        {
            try
            {
                // A freshly obtained Process object reads current counters on first access, so no
                // Refresh is needed before the first comparison.
                var process = Process.GetCurrentProcess();
                var memoryUsed = process.WorkingSet64;
                var privateMemory = process.PrivateMemorySize64;

                // Verifica memória crítica
                if (memoryUsed > MEMORY_CRITICAL_THRESHOLD || privateMemory > MEMORY_CRITICAL_THRESHOLD)
                {
                    // Either counter alone is enough: a 600 MB working set with 850 MB of private
                    // bytes takes this branch. Integer division truncates, so 838,860,801 bytes is
                    // logged as 800 MB.
                    var memoryMB = memoryUsed / 1024 / 1024;
                    var privateMB = privateMemory / 1024 / 1024;
                    
                    Util.CriarLog(
                        $"MEMÓRIA CRÍTICA: WorkingSet={memoryMB}MB, PrivateMemory={privateMB}MB. Forçando GC...",
                        "MemoryMonitor",
                        "CheckMemory",
                        warning: true
                    );

                    // Força coleta completa
                    GC.Collect(2, GCCollectionMode.Forced, true);
                    // Waiting for finalizers between two full, blocking, compacting collections
                    // lets the second pass reclaim objects released by finalizers that ran after
                    // the first.
                    GC.WaitForPendingFinalizers();
                    GC.Collect(2, GCCollectionMode.Forced, true);

                    // Verifica novamente após GC
                    process.Refresh();
                    // Only the working set is reported after collection, and it is read after
                    // Refresh has discarded the cached pre-collection values.
                    var afterGC = process.WorkingSet64 / 1024 / 1024;
                    Util.CriarLog($"Após GC: WorkingSet={afterGC}MB", "MemoryMonitor", "CheckMemory");
                }
                // Verifica memória de aviso
                else if (memoryUsed > MEMORY_WARNING_THRESHOLD || privateMemory > MEMORY_WARNING_THRESHOLD)
                {
                    // Reached when at least one counter is above 500 MB and neither is above 800
                    // MB; in Optimized mode the runtime may skip the generation-1 collection if it
                    // judges it not worthwhile.
                    var memoryMB = memoryUsed / 1024 / 1024;
                    var privateMB = privateMemory / 1024 / 1024;
                    
                    Util.CriarLog(
                        $"AVISO DE MEMÓRIA: WorkingSet={memoryMB}MB, PrivateMemory={privateMB}MB. Executando GC otimizado...",
                        "MemoryMonitor",
                        "CheckMemory"
                    );

                    // GC otimizado (mais rápido)
                    GC.Collect(1, GCCollectionMode.Optimized);
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged rather than rethrown, because an unhandled exception in a
                // timer callback would end the process.
                Util.CriarLog($"Erro ao verificar memória: {ex.Message}", "MemoryMonitor", "CheckMemory", warning: true);
            }
        }

        /// <summary>
        /// Obtém informações sobre o uso de memória
        /// </summary>
        public static MemoryInfo GetMemoryInfo()
        {
            try
            {
                var process = Process.GetCurrentProcess();
                process.Refresh();

                // Each figure is truncated to whole megabytes; GetTotalMemory(false) reports the
                // managed heap size without forcing a collection.
                return new MemoryInfo
                {
                    WorkingSetMB = process.WorkingSet64 / 1024 / 1024,
                    PrivateMemoryMB = process.PrivateMemorySize64 / 1024 / 1024,
                    VirtualMemoryMB = process.VirtualMemorySize64 / 1024 / 1024,
                    GCMemoryMB = GC.GetTotalMemory(false) / 1024 / 1024
                };
            }
            catch
            {
                // On any failure every field is zero.
                return new MemoryInfo();
            }
        }
    }

    /// <summary>
    /// Informações sobre uso de memória
    /// </summary>
    public class MemoryInfo
    {
        /// <summary>
        /// All values are whole megabytes, truncated by integer division when GetMemoryInfo fills
        /// them in.
        /// </summary>
        public long WorkingSetMB { get; set; }
        public long PrivateMemoryMB { get; set; }
        public long VirtualMemoryMB { get; set; }
        public long GCMemoryMB { get; set; }
    }
}
