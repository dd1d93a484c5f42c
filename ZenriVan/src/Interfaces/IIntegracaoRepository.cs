/*
 * Declares integration storage: loading one integration by type and filial, with an optional
 * version, either untyped as IntegracaoCompleta or as Integracao<T> with a credentials type;
 * saving it, deleting it by id, and listing all, optionally only the enabled ones.
 */
using System.Collections.Generic;
using ZenriVan.Enums;
using ZenriVan.Models;

namespace ZenriVan.Interfaces
{
    public interface IIntegracaoRepository
    {
        IntegracaoCompleta CarregarIntegracao(TipoIntegracao integracao, int filial, string versao = "");
        Integracao<T> CarregarIntegracao<T>(TipoIntegracao integracao, int filial, string versao = "") where T : IIntegracaoCredentials, new();
        void ExcluirIntegracao(int id);
        void SalvarIntegracao(IntegracaoCompleta integracao);
        List<Integracao<T>> Todos<T>(bool apenasHabilitados = false) where T : IIntegracaoCredentials, new();
    }
}
