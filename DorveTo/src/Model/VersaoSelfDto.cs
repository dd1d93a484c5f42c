using System;
using System.Data;
using System.Reflection;
using System.Web;
using EvneNex.Model;
using EvneNex.DB;
using EvneNex;

namespace DorveTo.Model
{
    public class VersaoSelfDto
    {
        #region DataMembers

        /// <summary>
        /// Versão do Driver PDV
        /// </summary>
        public string VersaoDriverPdv { get; set; }

        /// <summary>
        /// Versão do Self PDV
        /// </summary>
        public string VersaoSelfPdv { get; set; }

        /// <summary>
        /// Versão do Beltaro PDV 
        /// </summary>
        public string VersaoPdvlinx { get; set; }

        /// <summary>
        /// Versão do Beltaro TEF
        /// </summary>
        public string VersaoLinxtef { get; set; }

        /// <summary>
        /// Versão do SGR Linear
        /// </summary>
        public string VersaoSGRLinear { get; set; }

        /// <summary>
        /// Versão do VelleTo
        /// </summary>
        public string VersaoVelleTo { get; set; }

        /// <summary>
        /// Versão do PDV 
        /// </summary>
        public string VersaoPDV { get; set; }

        /// <summary>
        /// Versão do Clisitef
        /// </summary>
        public string VersaoClisitef { get; set; }

        /// <summary>
        /// Data de Atualização do Driver PDV
        /// </summary>
        public string DataDriver { get; set; }

        /// <summary>
        /// Data de Atualização do Beltaro PDV
        /// </summary>
        public string DataPdvlinx { get; set; }

        /// <summary>
        /// Data de Atualização do Beltaro Tef
        /// </summary>
        public string DataLinxtef { get; set; }

        /// <summary>
        /// Data de Atualização do Self PDV
        /// </summary>
        public string DataSelf { get; set; }

        /// <summary>
        /// Data de Atualização do VelleTo
        /// </summary>
        public string DataVelleTo { get; set; }

        /// <summary>
        /// Data de Atualização do Clisitef
        /// </summary>
        public string DataClisitef { get; set; }

        #endregion


        public static bool EnviaVersao(VersaoSelfDto dados, int loja, int caixa)
        {
            string query = "";  //variavel de armazenamento da query

            try
            {
                //verifica a data do ultimo registro enviado referente ao caixa solicitado
                string sQueryConsulta = string.Format("SELECT dt_atualizacao FROM cadecf_dados WHERE num_loja = {0} AND num_ecf = {1} " +
                                            "order by dt_atualizacao desc limit 1", loja, caixa);

                using (IDbConnection connectionDB = DBHelper.ConexaoBD(BancoConexao.WSLinear))
                using (IDataReader reader = DBHelper.RecuperaReader(sQueryConsulta, connectionDB, -1, CommandBehavior.Default))
                {
                    //caso o caixa com loja existir, realiza o UPDATE
                    if (DBHelper.HasRow(reader))
                    {
                        while (reader.Read())
                        {
                            DateTime data = reader.GetDateTime(reader.GetOrdinal("dt_atualizacao"));
                            string dataCompleta = data.ToString("yyyy-MM-dd");

                            //realiza o UPDATE dos dados do PDVBeltaro
                            query = "UPDATE cadecf_dados SET " +
                                "ver_driverdll   = '" + Escapa(dados.VersaoDriverPdv) + "', " +
                                "dt_driverdll    = '" + Escapa(dados.DataDriver) + "', " +
                                "ver_linxtefdll  = '" + Escapa(dados.VersaoLinxtef) + "', " +
                                "dt_linxtefdll   = '" + Escapa(dados.DataLinxtef) + "', " +
                                "ver_nfcedll     = '" + Escapa(dados.VersaoVelleTo) + "', " +
                                "dt_nfcedll      = '" + Escapa(dados.DataVelleTo) + "', " +
                                "ver_clisitefdll = '" + Escapa(dados.VersaoClisitef) + "', " +
                                "dt_clisitefdll  = '" + Escapa(dados.DataClisitef) + "', " +
                                "ver_self = '" + Escapa(dados.VersaoSelfPdv) + "', " +
                                "dt_selfdll  = '" + Escapa(dados.DataSelf) + "', " +
                                "dt_atualizacao  = '" + DateTime.Now.ToString("yyyy-MM-dd") + "', " +
                                 "ultrv = '', " +
                                   "ultxml = '', " +
                                     "ver_layout = '', " +
                                        "ver_firmware = '', " +
                                "num_serie = '' " +
                                string.Format("WHERE num_loja = {0} AND num_ecf = {1} AND dt_atualizacao = '{2}'", loja, caixa, dataCompleta);


                        }
                    }
                    //caso não exista o registro da loja e caixa, realiza o INSERT
                    else
                    {
                        query = "INSERT INTO cadecf_dados (" +
                                    "num_loja, num_ecf, " +
                                    "ver_driverdll, dt_driverdll, " +
                                    "ver_linxtefdll, dt_linxtefdll, " +
                                    "ver_nfcedll, dt_nfcedll, " +
                                    "ver_clisitefdll, dt_clisitefdll, ver_self, dt_selfdll, " +
                                    "dt_atualizacao" +
                                ") " +
                                string.Format("VALUES ({0}, '{1}','{2}', '{3}', '{4}', '{5}', '{6}', '{7}', '{8}', '{9}', '{10}', '{11}','{12}')",
                                   loja, caixa,
                                   Escapa(dados.VersaoDriverPdv), Escapa(dados.DataDriver),
                                   Escapa(dados.VersaoLinxtef), Escapa(dados.DataLinxtef),
                                   Escapa(dados.VersaoVelleTo), Escapa(dados.DataVelleTo),
                                   Escapa(dados.VersaoClisitef), Escapa(dados.DataClisitef), Escapa(dados.VersaoSelfPdv), Escapa(dados.DataSelf),
                                   DateTime.Now.ToString("yyyy-MM-dd")
                              );

                    }

                    //Realiza a persistencia do dados na tabela
                    BaseModel.ExecutaQuery(query);

                    return true;
                }
            }
            catch (Exception)
            {
                Util.CriarLog("Falha ao enviar dados da versão do SelfPDV", "VersaoSelfDto.cs", MethodInfo.GetCurrentMethod().Name, false, false, false, false);
                return false;
            }
        }

        private static string Escapa(string valor)
        {
            return valor == null ? null : valor.Replace("\\", "\\\\").Replace("'", "''");
        }
    }
}
