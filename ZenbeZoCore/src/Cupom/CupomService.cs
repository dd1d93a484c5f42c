/*
 * Exposes receipt recovery to COM and .NET callers. The async method posts the receipt number and
 * register to a path built from the company id. The synchronous method wraps it for callers that
 * cannot await. Both share the API client fixed in the constructor.
 */
using System.Runtime.InteropServices;
using ZenbeZo.Core.Api;
using ZenbeZo.Infra.DependencyInjection;

namespace ZenbeZo.Core.Cupom;

/// <summary>
/// AutoDual gives COM clients both late-bound and early-bound access to the class, and the fixed
/// Guid keeps its registered identity stable.
/// </summary>
[ComVisible(true)]
[ClassInterface(ClassInterfaceType.AutoDual)]
[Guid("69C8EBB8-D141-4649-BC3A-83A4F7D06F6C")]
public class CupomService : DependencyResolver, ICupomService
{
    private readonly IApiClient _apiClient;

    public CupomService(IApiClient? apiClient = null)
    {
        // Without a client given, the API client of the register settings (quadatro.ini) is used.
        if (_apiClient == null)        
            _apiClient = apiClient ?? new ApiClient(new Configuracao.ConfiguracaoIniProvider());        
    }    

    public async Task<RecuperaCupomDto> RecuperarCupomAsync
    (
        int empresaId,
        int cupom,
        int caixa
    )
    {
        // For example, empresaId 5 gives "/5/cupom/recuperar".
        var endpoint = $"/{empresaId}/cupom/recuperar";

        var cupomRequest = new CupomRequestDto { NumeroCupom = cupom, CaixaCancelamento = caixa }; 
        

        return await _apiClient.PostAsync<CupomRequestDto, RecuperaCupomDto>(endpoint, cupomRequest);
    }




    public RecuperaCupomDto RecuperarCupom(int empresaId, int cupom, int caixa)
    {
        // Running the async call on the thread pool keeps its continuations off the caller's
        // synchronization context, so blocking on GetResult here does not deadlock against that
        // context.
        return Task.Run(async () =>
        {
            return await RecuperarCupomAsync(empresaId, cupom, caixa).ConfigureAwait(false);
        }).GetAwaiter().GetResult();
    }
}
