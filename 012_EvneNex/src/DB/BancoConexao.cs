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
        help_gman
    }
}
