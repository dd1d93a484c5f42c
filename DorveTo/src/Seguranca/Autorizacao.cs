/*
 * Declares an action filter attribute, usable more than once on a class or method, that carries a
 * required permission and builds the error messages for an unknown user or a denied route.
 */
using System;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Filters;
using DorveTo.Controllers.Seguranca;
using DorveTo.Model.Seguranca;
using static EvneNex.Repositorio;

namespace DorveTo.Seguranca
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method, AllowMultiple = true)]
    public class Autorizacao : ActionFilterAttribute
    {
        public Permissoes Permissao { get; set; }

        private const string SEM_USUARIO = "Erro ao processar a requisição, não foi possível carregar as informações do usuário";

        private static string SEM_PERMISSAO(string rota, string metodo)
        {
            return SEM_PERMISSAO(rota, metodo, "");
        }

        private static string SEM_PERMISSAO(string rota, string metodo, string usuario)
        {
            // A null or empty user falls back to "Você", so metodo "GET" and rota "/api/x" give
            // "Você não possui permissão para acessar a rota [GET] /api/x".
            return (string.IsNullOrEmpty(usuario) ? "Você" : usuario) + " não possui permissão para acessar a rota [" + metodo + "] " + rota;
        }

    }
}
