namespace MideZo.Model.AtualizacaoAutomatica
{
    /// <summary>
    /// Kinds of dependency_type_id that a version's dependencies carry (Dependencia.DependecyTypeId):
    /// a system library, or a .NET Framework release whose Version is compared with the installed one.
    /// </summary>
    public enum enTipoDependencia
    {
        LibSistema = 1,
        DotNet = 2
    }
}
