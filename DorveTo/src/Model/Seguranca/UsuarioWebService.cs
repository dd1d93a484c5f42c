/*
 * Manages web-service user accounts in wslinear_usuarios and their permission codes in
 * wslinear_usuario_permissoes. Valido checks a login and password pair and fills Id.
 * RecuperaPeloToken finds the user owning an unexpired token and loads that user's permissions.
 * Gravar validates the user, inserts or updates it, then rewrites its permission rows. Most
 * methods build SQL text directly, passing strings through EscaparSql and integers as they are.
 * Only Login and Senha take part in data-contract serialization.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Security.Policy;
using DorveTo.Seguranca;
using EvneNex;
using EvneNex.DB;
using Data = EvneNex.Data;

namespace DorveTo.Model.Seguranca
{
    [DataContract]
    public class UsuarioWebService : ICloneable
    {
        [DataMember(Name = "login")]
        public string Login { get; set; }
        [DataMember(Name = "senha")]
        
        public string Senha { get; set; }
        [IgnoreDataMember]
        public int Id { get; set; }        
        /// <summary>
        /// Starts as an empty list, so a new instance can be saved or loaded without a null check.
        /// It is filled only by CarregaPermissoes or by the caller.
        /// </summary>
        [IgnoreDataMember]

        public List<Permissoes> PermissoesUsuario { get; set; } = new List<Permissoes>();

        /// <summary>
        /// Looks for a row matching both the escaped login and the escaped password. On a match it
        /// sets Id and returns true; otherwise Id keeps its previous value. Permissions are not
        /// loaded here.
        /// </summary>
        public bool Valido()
        {
            try
            {
                string query = "select id from wslinear_usuarios where login = '" + EscaparSql(Login) + "' and senha = '" + EscaparSql(Senha) + "'";

                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.WSLinear))
                {
                    using (IDataReader rdr = DBHelper.RecuperaReader(query, conn))
                    {
                        if (!rdr.Read())
                            return false;

                        Id = rdr.GetInt32(rdr.GetOrdinal("id"));
                        return true;
                    }
                }
            }
            catch
            {                
                throw;
            }
        }

        /// <summary>
        /// Replaces PermissoesUsuario with the codes linked to the current Id, so Id must already
        /// be set, for example by Valido.
        /// </summary>
        public void CarregaPermissoes()
        {
            string query = string.Format(@"SELECT p.codigo_permissao FROM wslinear_usuario_permissoes up 
                            INNER JOIN wslinear_permissoes p ON p.codigo_permissao = up.codigo_permissao
                            WHERE up.id_usuario = {0}", Id);

            PermissoesUsuario.Clear();

            using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.WSLinear))
            {
                using (IDataReader reader = DBHelper.RecuperaReader(query, conn))
                {
                    while (reader.Read())
                    {
                        var codigo = reader.GetInt32(reader.GetOrdinal("codigo_permissao"));
                        PermissoesUsuario.Add((Permissoes)codigo);                      
                    }
                }
            }
        }

        /// <summary>
        /// The multi-table DELETE with a LEFT JOIN removes the user and its permission rows in one
        /// statement. A user with no permissions is still removed.
        /// </summary>
        public bool Excluir()
        {
            return DBHelper.ExecutaInstrucaoSQL(string.Format(@"DELETE u, up FROM wslinear_usuarios u
                            LEFT JOIN wslinear_usuario_permissoes up ON up.id_usuario = u.id
                            WHERE u.id = {0}", Id));
        }

        public void Gravar()
        {
            try
            {
                // PodeGravar either returns true or throws ValidacaoException, so invalid data
                // stops the save with an exception.
                if (!PodeGravar())
                    return;

                // Id 0 marks a new user. Inserir sets Id from the generated key before the
                // permission steps, which depend on it.
                if (Id == 0)
                    Inserir();
                else                 
                    Atualizar();

                // Deleting every permission row for the user before saving the list drops any
                // permission no longer in PermissoesUsuario.
                RemoverPermissoes();
                SalvarPermissoes();
            }
            catch
            {
                throw;
            }
        }

        public object Clone()
        {
            // The permission list is copied into a new List, so adding or removing on the clone
            // leaves the original's list unchanged.
            return new UsuarioWebService() { Id = this.Id, Login = this.Login, Senha = this.Senha, PermissoesUsuario = new List<Permissoes>(this.PermissoesUsuario) };
        }

        #region protected methods    
        private bool PodeGravar()
        {
            if (string.IsNullOrEmpty(Login))
                throw new ValidacaoException("O nome do usuário está em branco, verifique.");

            if (string.IsNullOrEmpty(Senha))
                throw new ValidacaoException("A senha do usuário está em branco, verifique.");

            // Passing the current Id excludes the user's own row, so keeping the same login on
            // update passes. A new user, with Id 0, is checked against all rows whose id is not 0.
            if (LoginExiste(Login, Id))
                throw new ValidacaoException("Já existe outro usuário cadastrado com este nome de login, verifique.");

            return true;
        }
        
        private void Inserir()
        {
            var campos = new Data.Map();
            campos.Add("id", 0, Data.Map.TipoDadoX.N, Data.Map.TipoKeyX.AK);

            campos.Add("login", Login, Data.Map.TipoDadoX.C, Data.Map.TipoKeyX.None);
            campos.Add("senha", Senha, Data.Map.TipoDadoX.C, Data.Map.TipoKeyX.None);           

            // LastId from the save result, cast to int, becomes the new Id.
            Id = (int)campos.Salvar("wslinear_usuarios").LastId;
        }

        private void Atualizar()
        {
            // Strings are escaped and Id is formatted as a number.
            DBHelper.ExecutaInstrucaoSQL(string.Format("update wslinear_usuarios set login = '{0}', senha = '{1}' where id = {2}", EscaparSql(Login), EscaparSql(Senha), Id));
        }

        private void SalvarPermissoes()
        {
            foreach (var item in this.PermissoesUsuario)
            {
                var campos = new Data.Map();
                campos.Add("codigo_permissao", (int)item, Data.Map.TipoDadoX.N, Data.Map.TipoKeyX.PK);
                campos.Add("id_usuario", this.Id, Data.Map.TipoDadoX.N, Data.Map.TipoKeyX.PK);
                campos.Salvar("wslinear_usuario_permissoes");
            }
        }

        private void RemoverPermissoes()
        {
            DBHelper.ExecutaInstrucaoSQL(string.Format("delete from wslinear_usuario_permissoes where id_usuario = {0}", Id));
        }
        #endregion

        #region public static methods

        /// <summary>
        /// Returns every user with Id, Login and Senha but no permissions. Errors are logged
        /// through TrataErroLog and then rethrown.
        /// </summary>
        public static List<UsuarioWebService> RecuperaTodos()
        {
            List<UsuarioWebService> lista = new List<UsuarioWebService>();
            try
            {
                string query = @"select id, login, senha from wslinear_usuarios";

                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.WSLinear))
                {
                    using (IDataReader rdr = DBHelper.RecuperaReader(query, conn))
                    {
                        while (rdr.Read())
                        {
                            UsuarioWebService item = new UsuarioWebService();
                            item.Id = rdr.GetInt32(rdr.GetOrdinal("id"));
                            item.Login = rdr.GetString(rdr.GetOrdinal("login"));
                            item.Senha = rdr.GetString(rdr.GetOrdinal("senha"));
                            lista.Add(item);
                        }
                    }
                }

                return lista;
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }
        
        public static UsuarioWebService RecuperaPeloToken(string token)
        {
            try
            {
                // A token is valid while data_hora_geracao plus expira_em seconds is not before
                // NOW(). One generated at 10:00:00 with expira_em 3600 is accepted up to 11:00:00
                // inclusive.
                string query = $@"SELECT u.id, u.login
                                FROM wslinear_tokens t
                                INNER JOIN wslinear_usuarios u ON u.id = t.id_usuario
                                WHERE valor = '{ EscaparSql(token) }' AND ADDTIME(data_hora_geracao, SEC_TO_TIME(expira_em)) >= NOW()
                                LIMIT 1";

                using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.WSLinear))
                {
                    using (IDataReader rdr = DBHelper.RecuperaReader(query, conn))
                    {
                        // Unknown or expired tokens yield null, not an exception.
                        if (!rdr.Read())
                            return null;

                        UsuarioWebService item = new UsuarioWebService();
                        item.Id = rdr.GetInt32(rdr.GetOrdinal("id"));
                        item.Login = rdr.GetString(rdr.GetOrdinal("login"));

                        // Senha is not read; permissions are loaded so callers can check them on
                        // the returned user.
                        item.CarregaPermissoes();
                        return item;
                    }
                }
            }
            catch (Exception ex)
            {
                DBHelper.TrataErroLog(ex, MethodBase.GetCurrentMethod());
                throw;
            }
        }
        #endregion

        #region private static methods
        /// <summary>
        /// True when some row has this login under a different id.
        /// </summary>
        private static bool LoginExiste(string login, int id)
        {
            using (IDbConnection conn = DBHelper.ConexaoBD(BancoConexao.WSLinear))
            {                
                string filtro = string.Format("login = '{0}' and id != {1} ", EscaparSql(login), id);

                return DBHelper.RecuperaQuantidadeRegistroTabela("wslinear_usuarios", conn, filtro) > 0;
            }
        }

        /// <summary>
        /// Same escaping as in LogServidor: backslashes and single quotes are doubled, and null
        /// passes through.
        /// </summary>
        private static string EscaparSql(string valor)
        {
            return valor?.Replace("\\", "\\\\").Replace("'", "''");
        }
        #endregion
    }
}
