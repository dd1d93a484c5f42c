using System.Net.Http;
using System.Text;
using Newtonsoft.Json;
using ZenbeZo.Infra.Settings;

namespace ZenbeZo.Core.Api;

/// <summary>
/// JSON client of the store's API. The base address is UrlApi of the register settings; an
/// endpoint such as "/1/cupom/recuperar" is appended to it. A non-success status throws
/// HttpRequestException.
/// </summary>
public class ApiClient : IApiClient
{
    private static readonly HttpClient _http = new HttpClient();
    private readonly ISettingsProvider _settings;

    public ApiClient(ISettingsProvider settings)
    {
        _settings = settings;
    }

    public async Task<TResponse> PostAsync<TRequest, TResponse>(string endpoint, TRequest request)
    {
        var url = (_settings.ObterConfiguracao().UrlApi ?? "").TrimEnd('/') + "/" + endpoint.TrimStart('/');
        using var conteudo = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");
        using var resposta = await _http.PostAsync(url, conteudo).ConfigureAwait(false);
        resposta.EnsureSuccessStatusCode();
        var json = await resposta.Content.ReadAsStringAsync().ConfigureAwait(false);
        return JsonConvert.DeserializeObject<TResponse>(json)!;
    }
}
