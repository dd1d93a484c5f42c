namespace ZenbeZo.Core.Configuracao.Models;

/// <summary>
/// Register configuration read from quadatro.ini (keys named as the properties).
/// </summary>
public class ConfiguracaoPdv
{
    public string? UrlApi { get; set; }
}
