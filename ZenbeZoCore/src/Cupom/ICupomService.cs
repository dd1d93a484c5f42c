namespace ZenbeZo.Core.Cupom;

public interface ICupomService
{
    Task<RecuperaCupomDto> RecuperarCupomAsync(int empresaId, int cupom, int caixa);

    RecuperaCupomDto RecuperarCupom(int empresaId, int cupom, int caixa);
}
