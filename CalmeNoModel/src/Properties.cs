using System.Runtime.CompilerServices;

// The server-side Shipay client (CyviVia) uses this library's Http, CadECF, Singletons and Amount.
[assembly: InternalsVisibleTo("CyviVia")]
