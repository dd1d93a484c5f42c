// Namespaces que os chamadores importam (EvneNex, CydeRo, DorveTo) sem usar tipo algum deles:
// cada um só precisa existir nesta biblioteca para o "using" compilar.
namespace GalnoNor.Helpers { internal static class Namespace { } }
namespace GalnoNor.Metodos { internal static class Namespace { } }
namespace GalnoNor.Classes { internal static class Namespace { } }
namespace GalnoNor.Hermes { internal static class Namespace { } }
namespace GalnoNor.Model { internal static class Namespace { } }
namespace GalnoNor.Singleton { internal static class Namespace { } }
