// Stand-in for Swashbuckle.Core (Swagger for ASP.NET Web API): a plain stand-in that keeps the
// calls of DorveTo's Startup (EnableSwagger/EnableSwaggerUi) and the SwaggerResponse
// annotations of its controllers. It records the settings and publishes no document.
using System;
using System.Collections.Generic;
using System.Net;
using System.Web.Http;
using System.Web.Http.Description;

namespace Swashbuckle.Swagger.Annotations
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = true)]
    public class SwaggerResponseAttribute : Attribute
    {
        public SwaggerResponseAttribute(HttpStatusCode statusCode, string description = null, Type type = null)
            : this((int)statusCode, description, type) { }

        public SwaggerResponseAttribute(int statusCode, string description = null, Type type = null)
        {
            StatusCode = statusCode;
            Description = description;
            Type = type;
        }

        public int StatusCode { get; private set; }
        public string Description { get; private set; }
        public Type Type { get; private set; }
    }
}

namespace Swashbuckle.Application
{
    public class SwaggerDocsConfig
    {
        internal string Versao, Titulo;
        internal readonly List<string> ArquivosXml = new List<string>();
        internal Func<IEnumerable<ApiDescription>, ApiDescription> ResolvedorConflitos;
        internal bool NomeCompletoNosSchemas;

        public void SingleApiVersion(string version, string title) { Versao = version; Titulo = title; }
        public void IncludeXmlComments(string filePath) { ArquivosXml.Add(filePath); }
        public void ResolveConflictingActions(Func<IEnumerable<ApiDescription>, ApiDescription> conflictingActionsResolver) { ResolvedorConflitos = conflictingActionsResolver; }
        public void UseFullTypeNameInSchemaIds() { NomeCompletoNosSchemas = true; }
    }

    public class SwaggerUiConfig
    {
        internal bool ValidadorDesligado;

        public void DisableValidator() { ValidadorDesligado = true; }
    }

    public class SwaggerEnabledConfiguration
    {
        private readonly HttpConfiguration _config;

        internal SwaggerEnabledConfiguration(HttpConfiguration config) { _config = config; }

        public void EnableSwaggerUi(Action<SwaggerUiConfig> configure = null)
        {
            var ui = new SwaggerUiConfig();
            configure?.Invoke(ui);
            _config.Properties["SwaggerUiConfig"] = ui;
        }
    }

    public static class HttpConfigurationExtensions
    {
        public static SwaggerEnabledConfiguration EnableSwagger(this HttpConfiguration httpConfig, Action<SwaggerDocsConfig> configure = null)
        {
            var docs = new SwaggerDocsConfig();
            configure?.Invoke(docs);
            httpConfig.Properties["SwaggerDocsConfig"] = docs;
            return new SwaggerEnabledConfiguration(httpConfig);
        }
    }
}
