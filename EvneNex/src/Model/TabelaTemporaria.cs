/*
 * Wraps a temporary table whose name comes from DBHelper.RetornaNomeTabelaTemporaria and drops
 * that table on disposal.
 */
using System;
using System.Data;
using EvneNex.DB;

namespace EvneNex.Model
{
    public class TabelaTemporaria : IDisposable
    {
        public string Nome { get; set; }

        private readonly bool _temporary;
        private IDbConnection _cn;


        public TabelaTemporaria(string prefixo = null, IDbConnection cn = null)
        {
            _cn = cn;
            Nome = DBHelper.RetornaNomeTabelaTemporaria(prefixo);
        }

        public override string ToString()
        {
            return Nome;
        }

        public void Drop()
        {
            // A connection that is null or not open is replaced by null before the drop runs, so a
            // closed connection is never passed to ExecutaInstrucaoSQL.
            if (_cn?.State != ConnectionState.Open)
            {
                _cn = null;
            }
            // IF EXISTS lets Drop run more than once without an error.
            DBHelper.ExecutaInstrucaoSQL("DROP TABLE IF EXISTS " + Nome, false, _cn);
        }

        public void Dispose()
        {
            try
            {
                // Errors from the drop are swallowed, so disposal does not throw.
                Drop();
            }
            catch (Exception)
            { }
        }
    }
}
