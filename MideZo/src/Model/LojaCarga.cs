/*
 * Maps rows of diretorios_carga_centraliza to objects that hold a code and two directory paths,
 * with data contract names for serialization. Writes go through the base class: Gravar fills the
 * campos list with column values and hands the object to SalvarComReplace, storing paths with
 * forward slashes, while every reader turns forward slashes back into backslashes. Rows can be
 * read in two ways: by opening a dedicated connection and streaming a data reader, or by using a
 * connection the caller passes in and reading through a DataTable. PreencheDadosBasicos must have
 * run before Gravar, because it creates the campos list that Gravar clears.
 */
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace MideZo.Model
{
    [DataContract]
    public class LojaCarga : BaseModel
    {
        [DataMember(Name = "codigo")]
        public Int32 Codigo { get; set; }
        [DataMember(Name = "caminhoRX")]
        public string CaminhoRX { get; set; }
        [DataMember(Name = "caminhoTX")]
        public string CaminhoTX { get; set; }

        public LojaCarga()
        {
            // Sets the table name, the id column and the field lists at construction, so a new
            // object can be saved or filled right away.
            PreencheDadosBasicos();
        }

        public void PreencheDadosBasicos()
        {
            IdAutoIncrement = true;
            NomeCampoId = "id";
            NomeTabela = "diretorios_carga_centraliza";
            // Gravar calls campos.Clear(), so these lists must be non-null before any save.
            campos = new List<Campo>();
            camposCorrentes = new List<Campo>();
        }

        public bool Excluir()
        {
            // Empties the whole table, whatever this object's Id or monitor parameter id is.
            string sqlExecute = "truncate diretorios_carga_centraliza";
            return ExecutaQuery(sqlExecute);
        }

        public bool Gravar(long idMonitorParametro)
        {
            campos.Clear();
            // A path such as C:\carga\rx is stored as C:/carga/rx, and the loaders reverse this. A
            // null CaminhoRX or CaminhoTX throws a NullReferenceException here before anything is
            // saved.
            campos.Add(new Campo() { Nome = "caminho_rx", Valor = CaminhoRX.Replace("\\", "/"), TipoDado = "String" });
            campos.Add(new Campo() { Nome = "caminho_tx", Valor = CaminhoTX.Replace("\\", "/"), TipoDado = "String" });
            campos.Add(new Campo() { Nome = "codigo", Valor = Codigo, TipoDado = "Integer" });
            campos.Add(new Campo() { Nome = "id_monitor_parametro", Valor = idMonitorParametro, TipoDado = "Integer" });
            // Id takes the value SalvarComReplace returns, and success is reported only when that
            // value is above zero.
            Id = SalvarComReplace(this);
            return Id > 0;

        }


        public static List<LojaCarga> ConstruirListaLojasCarga(long idMonitorParametro)
        {
            // An empty filter adds nothing, because the append below is skipped for null or empty
            // text.
            return ConstruirListaLojasCarga(idMonitorParametro, "");
        }

        public static List<LojaCarga> ConstruirListaLojasCarga(long idMonitorParametro, string filtro)
        {
            var sqlExecute = string.Format(@" select caminho_rx, caminho_tx, codigo, id from diretorios_carga_centraliza where id_monitor_parametro = {0}", idMonitorParametro);
            if (!String.IsNullOrEmpty(filtro))
            {
                // The filter is appended directly after the where clause, so it must start with
                // its own space and connector, for example " and codigo = 5".
                sqlExecute += filtro;
            }

            List<LojaCarga> listaJobCarga = new List<LojaCarga>();

            try
            {
                // The connection and reader are disposed when the loop ends, so every row is
                // copied into a new object while the reader is open.
                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(sqlExecute, conn))
                    {
                        while (reader.Read())
                        {
                            LojaCarga lojaCarga = new LojaCarga();
                            lojaCarga.Codigo = reader.GetInt32(reader.GetOrdinal("codigo"));
                            // GetString throws on a NULL column, so a row without a path stops the
                            // whole load.
                            lojaCarga.CaminhoRX = reader.GetString(reader.GetOrdinal("caminho_rx")).Replace("/", "\\");
                            lojaCarga.CaminhoTX = reader.GetString(reader.GetOrdinal("caminho_tx")).Replace("/", "\\");
                            lojaCarga.Id = reader.GetInt32(reader.GetOrdinal("id"));
                            // The current row is handed to the base class while the reader is
                            // still positioned on it.
                            lojaCarga.AlimentaValoresCorrentes(reader);
                            listaJobCarga.Add(lojaCarga);
                        }
                    }
                }
            }
            catch
            {
                // The exception is rethrown unchanged, so callers see the original error and stack
                // trace.
                throw;
            }
            return listaJobCarga;
        }


        public static List<LojaCarga> ConstruirListaLojasCarga(long idMonitorParametro, IDbConnection connection)
        {
            // Same query as the other overloads, but it runs on the connection the caller
            // supplies.
            return ConstruirListaLojasCarga(idMonitorParametro, "", connection);
        }

        public static List<LojaCarga> ConstruirListaLojasCarga(long idMonitorParametro, string filtro, IDbConnection connection)
        {
            var sqlExecute = string.Format(@" select caminho_rx, caminho_tx, codigo, id from diretorios_carga_centraliza where id_monitor_parametro = {0}", idMonitorParametro);
            if (!String.IsNullOrEmpty(filtro))
            {
                sqlExecute += filtro;
            }

            List<LojaCarga> listaJobCarga = new List<LojaCarga>();

            try
            {
                // The caller's connection is used as given and is not disposed here.
                var dbHelper = new DBHelper();

                using (var dt = dbHelper.RecuperaDataTable(sqlExecute, connection))
                {
                    foreach (DataRow dr in dt.Rows)
                    {
                        LojaCarga lojaCarga = new LojaCarga();
                        // Cells are read through ToString and parsed, so a NULL id or codigo
                        // becomes empty text and Int32.Parse throws a FormatException.
                        lojaCarga.Codigo = Int32.Parse(dr["codigo"].ToString());
                        // Unlike the reader overload, a NULL path comes back as an empty string
                        // here instead of throwing.
                        lojaCarga.CaminhoRX = dr["caminho_rx"].ToString().Replace("/", "\\");
                        lojaCarga.CaminhoTX = dr["caminho_tx"].ToString().Replace("/", "\\");
                        lojaCarga.Id = Int32.Parse(dr["id"].ToString());
                        lojaCarga.AlimentaValoresCorrentes(dr);
                        listaJobCarga.Add(lojaCarga);
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
            return listaJobCarga;
        }
    }
}
