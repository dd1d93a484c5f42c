namespace EvneNex.DB
{
    /// <summary>
    /// Target database for a connection; most parameters default to velrivel, while schema lookup
    /// defaults to mysql.
    /// </summary>
    public enum BancoConexao
    {
        mysql,
        velrivel,
        repositorio,
        help_gman,
        // Bases das integrações (ZenriVan): no servidor da loja, a mesma base velrivel
        PDV = velrivel,
        Emporium = velrivel,
        DBLinear = velrivel,
        local = velrivel,
        BDDados = velrivel,
        Gpos = velrivel,
        Remoto = velrivel
    }
}
