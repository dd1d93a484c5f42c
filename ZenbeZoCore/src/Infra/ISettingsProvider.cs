namespace ZenbeZo.Infra.Settings;

public interface ISettingsProvider
{
    PdvSettings ObterConfiguracao();
}

/// <summary>
/// Register settings of quadatro.ini read by ZenbeZo.Core: UrlApi is the base address of the
/// store's API that ApiClient calls.
/// </summary>
public class PdvSettings
{
    public string? UrlApi { get; set; }
}
