/*
 * Credentials sent to the authentication endpoint, serialized as login and senha. CarregarConfig
 * reads the linear_monitor row from wslinear_usuarios. When that row is absent, it inserts the
 * user with an encrypted password, grants permission code 1 and calls itself again to read the new
 * row. ExisteConfiguracao reuses the same loading, so it can also create that user.
 */
using MideZo.Core.Model;
using System;
using System.Runtime.Serialization;
using EvneNex.DB;

namespace MideZo.Core.Model.WSLinear.Autenticacao
{
  [DataContract]
  public class TokenBody
  {
    [DataMember(Name = "login")]
    public string Login { get; set; }

    [DataMember(Name = "senha")]
    public string Senha { get; set; }

    public void CarregarConfig()
    {
      try
      {
        // A missing table raises an error here; only the user row is created automatically, never
        // the table.
        if (!LinearMonitorCommons.Model.BaseModel.TabelaExiste("wslinear_usuarios"))
          throw new Exception("Tabela wslinear_usuarios não existe.");

        string sql = @"select login, senha from wslinear_usuarios where login = 'linear_monitor' limit 1";

        using (var connection = DBHelper.ConexaoBD(BancoConexao.velrivel))
        using (var datareader = DBHelper.RecuperaReader(sql, connection))
        {
          if (datareader.Read())
          {
            Login = datareader.GetString(datareader.GetOrdinal("login"));
            Senha = datareader.GetString(datareader.GetOrdinal("senha"));
          }
          else
          {
            string senhaHash = CriptografiaHelper.Criptografar("<MONITOR_PASSWORD>");
            // Single quotes in the hash are doubled so it stays inside the SQL literal, and a null
            // hash is stored as an empty string.
            sql = $@"insert into wslinear_usuarios (login, senha) values ('linear_monitor', '{(senhaHash ?? string.Empty).Replace("'", "''")}')";
            LinearMonitorCommons.Model.BaseModel.ExecutaQuery(sql);

            sql = @"INSERT INTO wslinear_usuario_permissoes (codigo_permissao, id_usuario)
                                        SELECT 1 codigo_permissao,id AS id_usuario
                                        FROM wslinear_usuarios u
                                        WHERE u.login ='linear_monitor';";
            LinearMonitorCommons.Model.BaseModel.ExecutaQuery(sql);

            // Re-reads the row just inserted, so Login and Senha are filled from the database
            // rather than from local values.
            CarregarConfig();
          }
        }
      }
      catch
      {
        throw;
      }
    }

    /// <summary>
    /// Returns false when the table is missing or either field is empty. Because CarregarConfig
    /// inserts the user when absent, this check can write rows.
    /// </summary>
    public static bool ExisteConfiguracao()
    {
      try
      {
        if (LinearMonitorCommons.Model.BaseModel.TabelaExiste("wslinear_usuarios"))
        {
          var configToken = new TokenBody();
          configToken.CarregarConfig();

          if (string.IsNullOrEmpty(configToken.Senha) || string.IsNullOrEmpty(configToken.Login))
            return false;

          return true;
        }

        return false;
      }
      catch (Exception)
      {
        throw;
      }
    }
  }
}
