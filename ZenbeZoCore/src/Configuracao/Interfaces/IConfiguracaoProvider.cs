using ZenbeZo.Core.Configuracao.Models;

namespace ZenbeZo.Core.Configuracao.Interfaces;

public interface IConfiguracaoProvider
{
    ConfiguracaoPdv ObterConfiguracao();
}
