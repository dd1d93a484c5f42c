namespace MideZo.Core
{
	/// <summary>
	/// API URL
	/// </summary>
	public abstract class ApiURL
    {
        /// <summary>
        /// Recupera os chamados do server remoto.
        /// </summary>
        /// <returns>Uri chamados.</returns>
        public static string GetTasksUri()
        {
            // Every address here uses http and the single host from GetHost, so changing that host
            // moves all endpoints.
            return $"http://{GetHost()}/api/v2/tasks.json";
        }

        /// <summary>
        /// URL para buscar dados da licença
        /// </summary>
        public static string LicenseCustomerInfoUri()
        {
            // Only the host is interpolated. {0} stays literal in the returned text for the caller
            // to fill with string.Format.
            return $"http://{GetHost()}/api/v1/license/" + "{0}/customer_info";
        }

        /// <summary>
        /// URL para gerar uma licença.
        /// </summary>
        public static string LicenseGenerateUri()
        {
            return $"http://{GetHost()}/api/v1/license/generate";
        }

        /// <summary>
        /// URL para verificar no server central se o servidor está registrado em sua base.
        /// </summary>
        public static string CheckServerRegisterUri()
        {
            // {0} and {1} stay literal and must both be supplied by a later string.Format call.
            return $"http://{GetHost()}/api/v1/server_authorization/" + "{0}/{1}/check";
        }

        /// <summary>
        /// URL para recuperar dados do monitoramento
        /// </summary>
        public static string GetCustomerMonitoringUri()
        {
            return $"http://{GetHost()}/api/v1/customer_monitorings";
        }

        public static string GetApplicationsUpdateUri()
        {
            return $"http://{GetHost()}/api/v1/solution_versions/available_versions";
        }

        public static string GetCustomerVersionMonitoringUri(string cnpj)
        {
            // The CNPJ is appended as given, with no encoding, as the last path segment.
            return $"http://{GetHost()}/api/v1/customer_version_solutions/" + cnpj;
        }

        public static string GetMonitorUpdateUri()
        {
            // Returns the same address as GetApplicationsUpdateUri.
            return $"http://{GetHost()}/api/v1/solution_versions/available_versions";
        }

        public static string GetErrorMessagesUri()
        {
            return $"http://{GetHost()}/api/v1/error_messages";
        }

        public static string GetAnnouncementsUri()
        {
            return $"http://{GetHost()}/api/v1/announcements";
        }

        public static string GetBackgroundsUri()
        {
            return $"http://{GetHost()}/api/v1/solution_backgrounds";
        }
        public static string GetKnowledgeBasesUri()
        {
            return $"http://{GetHost()}/api/v1/knowledge_bases";
        }

        public static string GetHealthCheckUri()
        {
            return $"http://{GetHost()}/api/v1/health_check";
        }

        private static string GetHost()
        {
            // MIDEZO_API_HOST (host[:port]) points the central API at another address, e.g. a local stand-in.
            return System.Environment.GetEnvironmentVariable("MIDEZO_API_HOST") ?? "api.monitor.example";
        }
    }
}
