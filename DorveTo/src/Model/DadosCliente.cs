/*
 * Looks up a customer by CPF or CNPJ in the cg1 table and flattens the matching row into one
 * pipe-delimited line wrapped in a DadosCliente. Processar_Dados_Cliente picks the filter and
 * column layout by document length, then passes the text to ConstruirDados; any exception yields
 * null.
 */
using System;
using System.Runtime.Serialization;
using EvneNex.Model;

namespace DorveTo.Model
{
    public class DadosCliente : BaseModel
    {
        [DataMember(Name = "Linha")]
        public string Linha { get; set; }

        public DadosCliente() { }

        public static DadosCliente Processar_Dados_Cliente(string strCPFCNPJ, int iFilial) {
            try {
                string SQL;
                string Dados = "";
                System.Data.DataRow Cliente = null;
                // Single quotes are doubled so the document fits inside the quoted SQL literals
                // below, while the length checks still use the raw input; a null input throws here
                // and ends in the catch.
                string strDocumento = strCPFCNPJ.Replace("'", "''");

                SQL = "select c.cg1_cpf, c.cg1_rg, c.cg1_cgc, c.cg1_nome, c.cg1_end , c.cg1_numero,c.cg1_compl, c.cg1_bairro , c.cg1_cidade, ";
                SQL += "c.cg1_uf ,c.cg1_cep, c.cg1_inscestadual, c.cg1_inscmunicipal, c.cg1_ibge, c.cg1_celular, c.cg1_email ";
                SQL += "from cg1 c where ";
                // An 11-character input filters on cg1_cpf and a 14-character one on cg1_cgc; for
                // any other length nothing follows the where keyword.
                if(strCPFCNPJ.Length == 11) {
                    SQL += "c.cg1_cpf = '" + strDocumento + "'";
                };
                if (strCPFCNPJ.Length == 14) {
                    SQL += "c.cg1_cgc = '" + strDocumento + "'";
                };
                System.Data.DataTable dt = BaseModel.ExecutaQueryDT(SQL);
                if(dt != null && dt.Rows.Count > 0) {
                    // Each assignment overwrites the previous one, so when several rows match, the
                    // last row returned is used.
                    foreach (System.Data.DataRow r in dt.Rows) {
                        Cliente = r;
                    }
                    if (strCPFCNPJ.Length == 11) {
                        // The CPF layout has 14 fields:
                        // cpf|nome|end|numero|compl|bairro|ibge|cidade|uf|cep|1058|Brasil|celular|email.
                        // A DBNull column becomes an empty field through ToString.
                        Dados = Cliente["cg1_cpf"]?.ToString() + "|" + Cliente["cg1_nome"]?.ToString() + "|" + Cliente["cg1_end"]?.ToString() + "|" + Cliente["cg1_numero"]?.ToString() + "|" + Cliente["cg1_compl"]?.ToString() + "|" + Cliente["cg1_bairro"]?.ToString() + "|";
                        Dados += Cliente["cg1_ibge"]?.ToString() + "|" + Cliente["cg1_cidade"]?.ToString() + "|" + Cliente["cg1_uf"]?.ToString() + "|" + Cliente["cg1_cep"]?.ToString() + "|1058|Brasil" + "|" + Cliente["cg1_celular"]?.ToString() + "|";
                        Dados += Cliente["cg1_email"]?.ToString();
                    }
                    if (strCPFCNPJ.Length == 14) {
                        // The CNPJ layout starts with cg1_cgc and adds inscestadual and
                        // inscmunicipal before the email, giving 16 fields.
                        Dados = Cliente["cg1_cgc"]?.ToString() + "|" + Cliente["cg1_nome"]?.ToString() + "|" + Cliente["cg1_end"]?.ToString() + "|" + Cliente["cg1_numero"]?.ToString() + "|" + Cliente["cg1_compl"]?.ToString() + "|" + Cliente["cg1_bairro"]?.ToString() + "|";
                        Dados += Cliente["cg1_ibge"]?.ToString() + "|" + Cliente["cg1_cidade"]?.ToString() + "|" + Cliente["cg1_uf"]?.ToString() + "|" + Cliente["cg1_cep"]?.ToString() + "|1058|Brasil" + "|" + Cliente["cg1_celular"]?.ToString() + "|";
                        Dados += Cliente["cg1_inscestadual"]?.ToString() + "|" + Cliente["cg1_inscmunicipal"]?.ToString() + "|" + Cliente["cg1_email"]?.ToString();
                    }
                }

                // With no matching row Dados is still "", so the result is an object with an empty
                // Linha rather than null.
                return ConstruirDados(Dados);
            } catch (Exception) {
                return null;
            }
        }

        private static DadosCliente ConstruirDados(string Linha) {
            return new DadosCliente {
                Linha = Linha
            };
        }
    }
}
