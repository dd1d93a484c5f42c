namespace LinearMonitorCommons
{
    /// <summary>
    /// Integer codes passed to Helper.FormataData. Any other value formats to an empty string.
    /// </summary>
    public class DataFormato
    {
        /// <summary>
        /// Resultado com a data formatada, Exemplo: 2008-10-06
        /// </summary>
        public const int MysqlData = 0;

        /// <summary>
        /// Resultado com a hora formatada, Exemplo: 20:47:50
        /// </summary>
        public const int Hora = 1;

        /// <summary>
        /// Resultado com a data/hora formatada, Exemplo: 2009-01-07 20:47:50
        /// </summary>
        public const int MysqlDataHora = 2;
    }
}
