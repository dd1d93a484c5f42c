using System;

namespace GalvaLia.Data.FormatDate
{
    public enum TipoDataFormatar
    {
        /// <summary>yyyy-MM-dd HH:mm:ss, the form the databases store.</summary>
        DataHoraSegundosDateBase
    }

    public static class FormatarDataService
    {
        public static string FormataData(DateTime data, TipoDataFormatar tipo)
        {
            return data.ToString("yyyy-MM-dd HH:mm:ss");
        }
    }
}
