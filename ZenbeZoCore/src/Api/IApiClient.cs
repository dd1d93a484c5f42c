namespace ZenbeZo.Core.Api;

public interface IApiClient
{
    Task<TResponse> PostAsync<TRequest, TResponse>(string endpoint, TRequest request);
}
