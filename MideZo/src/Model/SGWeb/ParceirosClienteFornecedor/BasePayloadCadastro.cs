/*
 * Sends a partner record, for a person or company that is a client or supplier, to the integration
 * service and mirrors the outcome in the local parceiros_sgweb_dados table. Integrar picks DELETE,
 * POST or PUT from Apagar and IdSistemaWeb and hands the response to GravarRegistroEnviado. That
 * method takes the remote id from a POST reply, writes or deletes the local row, marks priority
 * rows as integrated and logs through ParceirosLog. A create rejected with a body containing
 * 'cadastrado' makes PesquisarCadastro look up the document and record the first match.
 * VincularContato attaches contacts to the partner found through them.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace MideZo.Model.SGWeb.ParceirosClienteFornecedor
{
    /// <summary>
    /// Only DataMember properties declared here go into the request body; IgnoreDataMember and
    /// unmarked properties such as MsgErro stay local.
    /// </summary>
    [DataContract]
    public class BasePayloadCadastro : LinearMonitorCommons.Model.BaseModel
    {
        /// <summary>
        /// Non-empty means the record is already known to be invalid. Integrar then sends nothing
        /// and logs this text as an error.
        /// </summary>
        public string MsgErro { get; set; }

        /// <summary>
        /// Quando o cpf/cnpj eh int prioritario eh enviado para ser processado em principio.
        /// </summary>
        public int IntegracaoPrioritaria { get; set; }

        [DataMember(Name = "contato")]
        public Contato Contato { get; set; }

        [DataMember(Name = "caracteristicas")]
        public List<int> Caracteristicas { get; set; }

        [DataMember(Name = "email")]
        public string Email { get; set; }

        [DataMember(Name = "telefone")]
        public string Telefone { get; set; }

        [DataMember(Name = "pessoaJuridica")]
        public PessoaJuridica PessoaJuridica { get; set; }

        [DataMember(Name = "pessoaFisica")]
        public PessoaFisica PessoaFisica { get; set; }

        [DataMember(Name = "funcionario")]
        public Funcionario Funcionario { get; set; }

        [DataMember(Name = "fornecedor")]
        public Fornecedor Fornecedor { get; set; }

        [DataMember(Name = "cliente")]
        public Cliente Cliente { get; set; }


        /// <summary>
        /// Remote id. 0 means the record is not created yet; a POST reply or a search fills it.
        /// </summary>
        [IgnoreDataMember]
        public long IdSistemaWeb { get; set; }

        [IgnoreDataMember]
        public int IdCliente { get; set; }

        [IgnoreDataMember]
        public int IdFornecedor { get; set; }

        [IgnoreDataMember]
        public int IdContatoCliente { get; set; }

        [IgnoreDataMember]
        public int IdContatoFornecedor { get; set; }

        [IgnoreDataMember]
        public string TipoPessoa { get; set; }

        /// <summary>
        /// Payload text that Integrar last serialized.
        /// </summary>
        [IgnoreDataMember]
        public string Json { get; set; }

        /// <summary>
        /// Asks for removal instead of create or update.
        /// </summary>
        [IgnoreDataMember]
        public bool Apagar { get; set; }

        public BasePayloadCadastro()
        {
            // Starts non-null so the payload carries an empty array rather than null.
            Caracteristicas = new List<int>();
        }

        public bool Integrar()
        {
            try
            {
                // Serialized before any branch, so Json holds the payload even when no request is
                // sent.
                Json = JsonConvert.SerializeObject(this);

                HttpResponseMessage response = null;

                if (string.IsNullOrEmpty(MsgErro))
                {
                    // A known id with Apagar sends DELETE, Apagar without an id sends nothing,
                    // id 0 sends POST to create, and any other id sends PUT to update.
                    if (Apagar && IdSistemaWeb > 0)
                        response = Http.Delete(Http.BaseUrl + $"/cadastros/parceiros/{IdSistemaWeb}");
                    else if (Apagar)
                        return true;
                    else if (IdSistemaWeb == 0)
                        response = Http.Post(Http.BaseUrl + EndPoint.POST_PARCEIROS, Json, true);
                    else
                        response = Http.Put(Http.BaseUrl + $"/cadastros/parceiros/{IdSistemaWeb}", Json);
                }
                else
                {
                    // A synthetic 404, passed on with erroCatalogado true, sends
                    // GravarRegistroEnviado straight to RegistrarErroLog and skips the send log.
                    response = new HttpResponseMessage() { StatusCode = HttpStatusCode.NotFound };
                }                

                return GravarRegistroEnviado(response, false, !string.IsNullOrEmpty(MsgErro));
            }
            catch(Exception ex)
            {
                throw;
            }
        }

        public bool VincularContato()
        {
            try
            {
                // The partner id is looked up locally from the contact ids. With 0, no partner row
                // is linked yet and nothing is sent.
                var idSgwebPrincipal = RetornaIdSgWebPrincipal();

                if (idSgwebPrincipal == 0)
                    return false;

                var listaIdContato = new List<int>();

                // Either or both contact ids go into the JSON array; with neither set, the array
                // is empty.
                if (IdContatoCliente > 0)
                    listaIdContato.Add(IdContatoCliente);

                if (IdContatoFornecedor > 0)
                    listaIdContato.Add(IdContatoFornecedor);

                var json = JsonConvert.SerializeObject(listaIdContato);
                var resposta = Http.Post(Http.BaseUrl + $"/cadastros/parceiros/{idSgwebPrincipal}/contatos/incluir", json, true);

                return resposta.IsSuccessStatusCode;
            }
            catch (Exception ex)
            {
                throw;
            }

        }

        int RetornaIdSgWebPrincipal()
        {
            var idSgWeb = 0;

            try
            {
                var sql = @"select a.id_sgweb from parceiros_sgweb_dados a";

                // The client contact is used when IdContatoCliente is set; otherwise the supplier
                // contact table is joined with IdContatoFornecedor.
                if (IdContatoCliente > 0)
                    sql += $" inner join cg1_tel b on a.cg1_cod = b.cg1_cod where b.cg1_chave = {IdContatoCliente}";
                else
                    sql += $" inner join cg2_tel b on a.cg2_cod = b.cg2_cod where b.cg2_chave = {IdContatoFornecedor}";

                sql += " limit 1";

                using (var conexaoBD = LinearMonitorCommons.DB.DBHelper.ConexaoBD())
                {
                    using (var reader = LinearMonitorCommons.DB.DBHelper.RecuperaReader(sql, conexaoBD))
                    {
                        // limit 1 gives at most one row; with none, idSgWeb stays 0.
                        while (reader.Read())
                        {
                            idSgWeb = reader.GetInt32(reader.GetOrdinal("id_sgweb"));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw;
            }

            return idSgWeb;
        }

        public bool PesquisarCadastro()
        {
            try
            {
                var pesquisa = new PesquisaCPFCNPJ()
                {
                    Documento = TipoPessoa.Equals("F") ? PessoaFisica.Cpf : PessoaJuridica.Cnpj
                };

                pesquisa.Paginacao.PageSize = 1;

                string json = JsonConvert.SerializeObject(pesquisa);

                var response = Http.Post(Http.BaseUrl + EndPoint.POST_PARCEIROS_PESQUISA, json, true);

                // pesquisa true keeps GravarRegistroEnviado from starting another search, so a
                // lookup never triggers a further lookup.
                return GravarRegistroEnviado(response, true);
            }
            catch(Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Applies a response to local state and returns true unless something throws. Example: a
        /// successful POST create sets IdSistemaWeb from content.id, replaces the local row and
        /// marks priority rows integrated. A failed create whose body contains 'cadastrado' runs a
        /// search that records the existing remote id. Any other failure that is not catalogued
        /// only gets the send log.
        /// </summary>
        public virtual bool GravarRegistroEnviado(HttpResponseMessage response, bool pesquisa,
                                    bool erroCatalogado = false)
        {
            try
            {
                if (response.IsSuccessStatusCode)
                {
                    if (!Apagar)
                    {
                        // Only POST replies are read for an id; a PUT keeps the id already known.
                        if (response.RequestMessage.Method.Method == "POST")
                        {
                            if (pesquisa)
                            {
                                var responsePesquisa = JsonConvert.DeserializeObject<ResponseHttpParceirosLista>(response.Content.ReadAsStringAsync().Result);

                                // An id set earlier is never overwritten, and an empty search
                                // result leaves it at 0.
                                if (IdSistemaWeb == 0 && responsePesquisa.ListaDados.Lista.Any())
                                    IdSistemaWeb = responsePesquisa.ListaDados.Lista[0].Id;
                            }
                            else
                            {
                                var responseHttpParceiros = JsonConvert.DeserializeObject<ResponseHttpParceiros>(response.Content.ReadAsStringAsync().Result);

                                if (IdSistemaWeb == 0)
                                    IdSistemaWeb = responseHttpParceiros.Dados.Id;
                            }
                        }


                        // With Id 0, inherited from the base model, the key is written as null so
                        // the database assigns one for a new row.
                        var sql = "replace into parceiros_sgweb_dados (id, cg1_cod, cg2_cod, cg1_chave, cg2_chave, id_sgweb, telefone, email, tipopessoa, cpf, nome, fantasia, cnpj) values (" +
                             (Id == 0 ? "null" : Id.ToString()) + "," +
                             $"{IdCliente}, {IdFornecedor}, {IdContatoCliente}, {IdContatoFornecedor}, {IdSistemaWeb}, '{EscaparTexto(Telefone)}', '{EscaparTexto(Email)}',  '{EscaparTexto(TipoPessoa)}'";

                        // A person writes the CPF, the first name into nome, the surname into
                        // fantasia and an empty cnpj. A company writes an empty cpf, then company
                        // name, trade name and CNPJ.
                        if (TipoPessoa.Equals("F"))
                            sql += $", '{EscaparTexto(PessoaFisica.Cpf)}', '{EscaparTexto(PessoaFisica.Nome)}', '{EscaparTexto(PessoaFisica.SobreNome)}', '')";
                        else
                            sql += $", '', '{EscaparTexto(PessoaJuridica.RazaoSocial)}', '{EscaparTexto(PessoaJuridica.NomeFantasia)}', '{EscaparTexto(PessoaJuridica.Cnpj)}')";

                        ExecutaQuery(sql);
                        var instrucaoSQL = "update sgwebprioridades set integrado = 1 ";

                        // Pending rows in sgwebprioridades are marked integrated for whichever of
                        // the client and supplier codes is set, tagged 'C' and 'F'.
                        if (IdCliente != 0)
                            DBHelper.ExecutaInstrucaoSQL(instrucaoSQL + $" where codclientefornec = {IdCliente} and tipoclientefornec = 'C' ");
                        if (IdFornecedor != 0)
                            DBHelper.ExecutaInstrucaoSQL(instrucaoSQL + $" where codclientefornec = {IdFornecedor} and tipoclientefornec = 'F' ");

                    }
                    else
                    {
                        // A confirmed delete removes the local mirror row by remote id.
                        ExecutaQuery($"delete from parceiros_sgweb_dados where id_sgweb =  {IdSistemaWeb}");
                    }
                }
                else if (!erroCatalogado)
                {
                    // The body is lower-cased before matching, so 'cadastrado' in any case counts.
                    // Deletes and searches never start a search.
                    if(response.Content.ReadAsStringAsync().Result.Replace("'", "*").Replace('\n', ' ').ToLower().Contains("cadastrado") && !Apagar && !pesquisa)
                        PesquisarCadastro();
                }
                else
                {
                    RegistrarErroLog(MsgErro);
                }

                // Catalogued errors were logged by RegistrarErroLog, so no send log follows.
                if(!erroCatalogado)
                    RegistrarLogEnvio(response, pesquisa);

                return true;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Doubles backslashes and single quotes for use inside quoted SQL text. Null stays null
        /// and interpolates as an empty string. Example: d'agua becomes d''agua.
        /// </summary>
        static string EscaparTexto(string valor)
        {
            return valor?.Replace("\\", "\\\\").Replace("'", "''");
        }


        /// <summary>
        /// Hands this record and the message to ParceirosLog.
        /// </summary>
        public void RegistrarErroLog(string mensagemErro)
        {
            ParceirosLog log = null;

            try
            {
                log = new ParceirosLog();

                log.RegistrarErroLog(this, mensagemErro);
            }
            catch (Exception ex)
            {
                throw;
            }
            finally
            {
                if (log != null)
                    log = null;
            }
        }

        /// <summary>
        /// Hands the response, this record and the search flag to ParceirosLog.
        /// </summary>
        void RegistrarLogEnvio(HttpResponseMessage response, bool pesquisa)
        {
            ParceirosLog parceirosLog = null;

            try
            {
                parceirosLog = new ParceirosLog();

                parceirosLog.RegistrarLog(response, this, pesquisa);
            }
            catch (Exception ex)
            {
                throw;
            }
            finally
            {
                if (parceirosLog != null)
                    parceirosLog = null;
            }
        }
    }

    [DataContract]
    public class PessoaJuridica
    {
        [DataMember(Name = "cnpj")]
        public string Cnpj { get; set; }

        [DataMember(Name = "razaoSocial")]
        public string RazaoSocial { get; set; }

        [DataMember(Name = "nomeFantasia")]
        public string NomeFantasia { get; set; }
    }
    [DataContract]
    public class PessoaFisica
    {
        [DataMember(Name = "cpf")]
        public string Cpf { get; set; }

        [DataMember(Name = "nome")]
        public string Nome { get; set; }

        [DataMember(Name = "sobreNome")]
        public string SobreNome { get; set; }

        /// <summary>
        /// Nullable, so an unknown birth date is sent as null.
        /// </summary>
        [DataMember(Name = "nascimento")]
        public DateTime? DataNascimento { get; set; }
    }

    [DataContract]
    public class Contato
    {
        [DataMember(Name = "idParceiro")]
        public int IdParceiro { get; set; }

        [DataMember(Name = "observacoes")]
        public string Observacoes { get; set; }
    }

    [DataContract]
    public class Funcionario
    {
        [DataMember(Name = "matricula")]
        public string Matricula { get; set; }
    }

    [DataContract]
    public class Fornecedor
    {
        [DataMember(Name = "tipo")]
        public int Tipo { get; set; }
    }

    [DataContract]
    public class Cliente
    {
        /// <summary>
        /// Serialized as the tipos array.
        /// </summary>
        [DataMember(Name = "tipos")]
        public List<int> Tipo { get; set; }
    }

    [DataContract]
    public class ResponseHttpParceiros
    {
        /// <summary>
        /// Create reply; GravarRegistroEnviado reads its Id when IdSistemaWeb is still 0.
        /// </summary>
        [DataMember(Name = "content")]
        public Dados Dados { get; set; }
    }

    [DataContract]
    public class ResponseHttpParceirosLista
    {
        /// <summary>
        /// Search reply; GravarRegistroEnviado reads the Id of the first item in its list.
        /// </summary>
        [DataMember(Name = "content")]
        public ListaDados ListaDados { get; set; }
    }
}
