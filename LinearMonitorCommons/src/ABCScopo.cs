namespace LinearMonitorCommons
{
    /// <summary>
    /// Level of the ABC curve grouping, as stored in the parameter PROD_CLASS_ABC_FAMILIA_NIVEL
    /// (any other value groups nothing).
    /// </summary>
    public enum ABCScopo
    {
        Familia = 1,
        Departamento = 2,
        Secao = 3
    }
}
