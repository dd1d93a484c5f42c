using System.Runtime.CompilerServices;

// clsGeralNFCe (ClsGeralNfce.cs) is compiled into CydeRo, whose command-line jobs use it; COM and
// .NET callers of ConsomeWS.dll reach it through this forward.
[assembly: TypeForwardedTo(typeof(ConsomeWS.clsGeralNFCe))]
