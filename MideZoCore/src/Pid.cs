using System;
using System.IO;
using LinearMonitorCommons;

namespace MideZo.Core {
    public abstract class Pid {
        /// <summary>
        /// Builds "&lt;base directory&gt;&lt;lowercase name&gt;.pid". A leftover file that can be
        /// deleted is removed. A file that cannot be deleted counts as in use, which throws or
        /// returns "" when throwException is false.
        /// </summary>
        public static string Path(string pidName, bool throwException = true) {
            string result;
            try {
                result = $"{AppDomain.CurrentDomain.BaseDirectory}{pidName.ToLower()}.pid";
                if (File.Exists(result) && PidEmUso(result))
                {
                    if (throwException)
                    {
                       throw new MonitorException("Erro intencional por já existir processo em execucao");
                    }
                    result = "";
                }
            }
            catch (Exception) {
                throw;
            }
            return result;
        }

        private static bool PidEmUso(string pidPath) {
            try {
                File.Delete(pidPath);
            }
            catch (Exception) {
                return true;
            }

            return false;
        }

    }
}
