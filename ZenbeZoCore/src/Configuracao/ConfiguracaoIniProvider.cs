/*
 * Loads the register settings from one INI file and returns them as ConfiguracaoPdv or as
 * PdvSettings, depending on which interface the caller uses. Each call builds the path and opens
 * the file again, so nothing is cached between calls.
 */
using System.IO;
using ZenbeZo.Core.Configuracao.Interfaces;
using ZenbeZo.Core.Configuracao.Models;
using ZenbeZo.Infra.Settings;

namespace ZenbeZo.Core.Configuracao;

internal class ConfiguracaoIniProvider : IConfiguracaoProvider, ISettingsProvider
{
    private IniFile GetIniFile()
    {    
        // The INI file sits on the drive holding this assembly. An assembly loaded from
        // C:\app\x.dll gives C:\projetos\quadatro\quadatro.ini.
        var raiz = Path.GetPathRoot(typeof(ConfiguracaoIniProvider).Assembly.Location);
        var pasta = Path.Combine(raiz!, "projetos", "quadatro");
        var caminho = Path.Combine(pasta, "quadatro.ini");
        return new IniFile(caminho, FileAccess.ReadWrite);
    }


    public ConfiguracaoPdv ObterConfiguracao()
    {
        return GetIniFile().GetFile<ConfiguracaoPdv>();
    }


    /// <summary>
    /// Explicit implementation, reached only through an ISettingsProvider reference, because the
    /// public method with the same name returns ConfiguracaoPdv instead.
    /// </summary>
    PdvSettings ISettingsProvider.ObterConfiguracao()
    {
        return GetIniFile().GetFile<PdvSettings>();
    }
}
