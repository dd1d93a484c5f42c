using System.Runtime.InteropServices;

namespace ZenbeZo.Core.Startup;

/// <summary>
/// COM start of the core for the register. The services of ZenbeZo.Core build what they use on
/// each call (settings from quadatro.ini, integrations from the database), so there is nothing
/// to prepare ahead.
/// </summary>
[ComVisible(true)]
[ClassInterface(ClassInterfaceType.AutoDual)]
[ProgId("ZenbeZo.Core.Startup.Configurador")]
public class Configurador
{
    public void ConfigurarInicializacaoInterop()
    {
    }
}
