using System.Collections;
using System.Runtime.InteropServices;
using System.Web.Script.Serialization;
using Newtonsoft.Json;
using ZenriVan.Enums;
using ZenriVan.Models.Mercafacil;
using ZenriVan.Services.Mercafacil;

namespace ZenbeZo.Core.ZenriVanWrapper;

/// <summary>
/// COM face of the Mercafacil transaction service for the register (CyteDor's
/// MercaFacilTransacoesCoreConsumer). Arguments come late-bound, so they are taken as object and
/// converted; requests arrive as the register's JSON and every answer goes back as the JSON of
/// the service's response.
/// </summary>
[ComVisible(true)]
[ClassInterface(ClassInterfaceType.AutoDual)]
[ProgId("ZenbeZo.Core.ZenriVanWrapper.MercaFacilTransacoesServiceWrapper")]
public class MercaFacilTransacoesServiceWrapper
{
    /// <summary>
    /// The register calls it after creating this object: reaching it means the core answers.
    /// </summary>
    public bool ValidaComunicacao() => true;

    public string StartTransaction(object filial, object versaoPdv, object cliente, object caixa, object rv)
    {
        var dados = cliente as IDictionary;
        var clienteMercafacil = new Cliente
        {
            Cpf = Convert.ToString(dados?["document_no"]),
            Telefone = Convert.ToString(dados?["phone"])
        };
        var loja = Convert.ToInt32(filial);
        return Json(new MercaFacilTransacoesService(loja).StartTransaction(loja, Convert.ToString(versaoPdv), clienteMercafacil, Convert.ToString(caixa), Convert.ToString(rv)).Result);
    }

    public string MessageTransaction(object json, object filial, object versaoPdv, object caixa)
    {
        var dados = Ler(json);
        var request = new MensageriaRequest { Id = Texto(dados, "id"), Tag = Texto(dados, "tag"), Input = Texto(dados, "input") };
        var loja = Convert.ToInt32(filial);
        return Json(new MercaFacilTransacoesService(loja).MessageTransaction(request, loja, Convert.ToString(versaoPdv), Convert.ToString(caixa)).Result);
    }

    public string PreApplyTransaction(object filial, object json)
    {
        var dados = Ler(json);
        var carrinho = new Carrinho
        {
            TransactionId = Texto(dados, "transaction_id"),
            Items = ((dados.TryGetValue("items", out var itens) ? itens as IEnumerable : null) ?? new object[0])
                .Cast<IDictionary<string, object>>()
                .Select(item => new Item
                {
                    CodigoBarras = Texto(item, "barCode"),
                    Quantidade = Convert.ToDecimal(item["quantity"]),
                    Codigo = Texto(item, "id"),
                    Total = Convert.ToDecimal(item["total"])
                }).ToList()
        };
        var loja = Convert.ToInt32(filial);
        return Json(new MercaFacilTransacoesService(loja).PreApplyTransaction(loja, "", carrinho).Result);
    }

    public string ApplyTransaction(object filial, object versaoPdv, object id)
    {
        var loja = Convert.ToInt32(filial);
        return Json(new MercaFacilTransacoesService(loja).ApplyTransaction(loja, Convert.ToString(versaoPdv), Convert.ToString(id)).Result);
    }

    public string CancelTransaction(object filial, object versaoPdv, object id, object tipoCancelamento)
    {
        var loja = Convert.ToInt32(filial);
        return Json(new MercaFacilTransacoesService(loja).CancelTransaction(loja, Convert.ToString(versaoPdv), Convert.ToString(id), (TipoCancelamento)Convert.ToInt32(tipoCancelamento)).Result);
    }

    public string ConfirmTransactionCancelled(object filial, object id, object tipoCancelamento)
    {
        var loja = Convert.ToInt32(filial);
        return Json(new MercaFacilTransacoesService(loja).ConfirmTransactionCancelled(loja, Convert.ToString(id), (TipoCancelamento)Convert.ToInt32(tipoCancelamento)).Result);
    }

    public string ConfirmTransaction(object filial, object versaoPdv, object id, object cpf, object identificar)
    {
        var loja = Convert.ToInt32(filial);
        return Json(new MercaFacilTransacoesService(loja).ConfirmTransaction(loja, Convert.ToString(versaoPdv), Convert.ToString(id), Convert.ToString(cpf), Convert.ToBoolean(identificar)).Result);
    }

    public string ConfirmTransactionFinished(object filial, object id, object cpf, object identificado, object rv, object caixa)
    {
        var loja = Convert.ToInt32(filial);
        return Json(new MercaFacilTransacoesService(loja).ConfirmTransactionFinished(loja, Convert.ToString(id), Convert.ToString(cpf), Convert.ToBoolean(identificado), Convert.ToString(rv), Convert.ToString(caixa)).Result);
    }

    private static Dictionary<string, object> Ler(object json) =>
        new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(Convert.ToString(json));

    private static string Texto(IDictionary<string, object> dados, string chave) =>
        dados.TryGetValue(chave, out var valor) ? Convert.ToString(valor) : null!;

    private static string Json(object resposta) => JsonConvert.SerializeObject(resposta);
}
