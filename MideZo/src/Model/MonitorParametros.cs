/*
 * Holds the configuration kept in configuracoes_carga_centralizada together with its list of
 * LojaCarga rows, and loads or saves both as one unit. Loading reads only the row with the highest
 * id, then fills LojasCarga from diretorios_carga_centraliza using that id. Saving writes the
 * configuration row first, then writes each LojaCarga with the resulting id as its
 * id_monitor_parametro. As in LojaCarga, one loader opens its own connection and reads with a data
 * reader, and the other reads through a DataTable on a connection the caller provides. Excluir
 * truncates both tables.
 */
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace MideZo.Model
{
    [DataContract]
    public class MonitorParametros : BaseModel
    {
        [DataMember(Name = "leitorRetornosCargas")]
        public string LeitorRetornoCargas { get; set; }
        [DataMember(Name = "distribuidorCargas")]
        public string DistribuidorCargas { get; set; }
        [DataMember(Name = "lojasCargas")]
        public List<LojaCarga> LojasCarga { get; set; }
        [DataMember(Name = "maquinaConcentrador")]
        public bool MaquinaConcentrador { get; set; }

        public MonitorParametros()
        {
            // Prepares the table metadata and creates the field lists that Gravar clears and
            // refills.
            PreencheDadosBasicos();
        }

        public static MonitorParametros Carregar()
        {
            MonitorParametros monitorParametros = null;
            try
            {
                // Only forwards to the connection-opening loader. Errors are rethrown as they are.
                monitorParametros = RecuperaMonitorParametros();
            }
            catch (Exception)
            {
                throw;
            }
            return monitorParametros;
        }


        public void PreencheDadosBasicos()
        {
            IdAutoIncrement = true;
            NomeCampoId = "id";
            NomeTabela = "configuracoes_carga_centralizada";
            campos = new List<Campo>();
            camposCorrentes = new List<Campo>();
        }

        public bool Excluir()
        {
            // Throws if LojasCarga is null or empty. The first store serves only to run its
            // table-wide truncate, and that call's result is ignored, so only the second truncate
            // decides the return value.
            LojasCarga.First().Excluir();
            return ExecutaQuery("truncate configuracoes_carga_centralizada");
        }

        public bool Gravar()
        {
            campos.Clear();
            campos.Add(new Campo() { Nome = "leitor_retorno_cargas", Valor = LeitorRetornoCargas, TipoDado = "String" });
            campos.Add(new Campo() { Nome = "distribuidor_cargas", Valor = DistribuidorCargas, TipoDado = "String" });
            // The flag is sent with TipoDado Integer. The DataTable loader reads it back through
            // Convert.ToInt16.
            campos.Add(new Campo() { Nome = "maquina_concentrador", Valor = MaquinaConcentrador, TipoDado = "Integer"});
            // Reloads the newest stored row only to reuse its id, so Salvar updates that row
            // instead of adding another. If the table is empty, the fresh object keeps its initial
            // Id.
            var monitorParametros = RecuperaMonitorParametros();
            Id = monitorParametros.Id;
            // The condition is built as text, so Id 7 gives "id=7". Id then takes Salvar's return
            // value, which the stores below receive as their parent id.
            Id = Salvar(this, "id=" + Id);
            // A null list is treated as empty. DataContractSerializer does not run constructors,
            // so this call gives deserialized stores non-null campos lists before Gravar clears
            // them.
            foreach (var l in LojasCarga ?? new List<LojaCarga>())
            {
                l.PreencheDadosBasicos();
                // Each store's result is ignored, and the return value reflects only the
                // configuration row.
                l.Gravar(Id);
            }
            
            return Id > 0;

        }

        public static MonitorParametros RecuperaMonitorParametros()
        {
            // Ordering by id descending with limit 1 picks the most recently inserted
            // configuration.
            string sqlExecute = "select leitor_retorno_cargas, distribuidor_cargas, maquina_concentrador, id from configuracoes_carga_centralizada order by id desc limit 1";

            // Returned as it is when no row exists, with a null LojasCarga and null text fields.
            MonitorParametros monitorParametros = new MonitorParametros();

            try
            {
                using (var conn = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    using (var reader = DBHelper.RecuperaReader(sqlExecute, conn))
                    {
                        if (reader.Read())
                        {
                            monitorParametros.Id = (long)reader.GetInt32(reader.GetOrdinal("id"));
                            // Loads the stores through the overload that opens its own connection,
                            // while this reader's connection is still open.
                            monitorParametros.LojasCarga = LojaCarga.ConstruirListaLojasCarga(monitorParametros.Id);
                            monitorParametros.MaquinaConcentrador = DBHelper.RecuperaCampoReader(reader, "maquina_concentrador");
                            monitorParametros.DistribuidorCargas = reader.GetString(reader.GetOrdinal("distribuidor_cargas"));
                            monitorParametros.LeitorRetornoCargas = reader.GetString(reader.GetOrdinal("leitor_retorno_cargas"));
                            monitorParametros.AlimentaValoresCorrentes(reader);
                        }
                    }
                }
            }
            catch
            {
                throw;
            }
            return monitorParametros;
        }

        public static MonitorParametros RecuperaMonitorParametros(IDbConnection connection)
        {
            string sqlExecute = "select leitor_retorno_cargas, distribuidor_cargas, maquina_concentrador, id from configuracoes_carga_centralizada order by id desc limit 1";

            MonitorParametros monitorParametros = new MonitorParametros();

            try
            {
                var dbHelper = new DBHelper();

                using (var dt = dbHelper.RecuperaDataTable(sqlExecute, connection))
                {
                    foreach (DataRow dr in dt.Rows)
                    {
                        // Because of limit 1, this loop runs at most once.
                        monitorParametros.Id = Int32.Parse(dr["id"].ToString());
                        // Passes the same connection, so the store list is read on it as well.
                        monitorParametros.LojasCarga = LojaCarga.ConstruirListaLojasCarga(monitorParametros.Id, connection);
                        // The column text goes through a number to a flag: "1" gives true and "0"
                        // gives false. Non-numeric text such as "True" throws a FormatException.
                        monitorParametros.MaquinaConcentrador = Convert.ToBoolean(Convert.ToInt16(dr["maquina_concentrador"].ToString()));
                        monitorParametros.DistribuidorCargas = dr["distribuidor_cargas"].ToString();
                        monitorParametros.LeitorRetornoCargas = dr["leitor_retorno_cargas"].ToString();

                        monitorParametros.AlimentaValoresCorrentes(dr);
                    }
                    dt.Dispose();
                }
            }
            catch (Exception)
            {
                throw;
            }
            return monitorParametros;
        }
    }
}
