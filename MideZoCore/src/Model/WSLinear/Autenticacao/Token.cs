/*
 * Keeps a key for the web service in static, process-wide properties. Recuperar loads credentials
 * from the database, then either requests a new key when none is held or, through Atualizar,
 * requests one only after the stored expiry has passed. ObterNovo posts the credentials as JSON to
 * the api/autenticar endpoint and stores the returned value and lifetime through AtribuirChave.
 */
using MideZo.Core.Model.WSLinear.Autenticacao;
using MideZo.Core.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using Newtonsoft.Json;
using System;
using System.Net;
using System.Web.Http;
using EvneNex.Model;

namespace MideZo.Core.Model.WSLinear.Autenticacao
{
  public static class Token
  {
    public static DateTime DataHoraFimValidade { get; set; }

    public static string Chave { get; set; }

    /// <summary>
    /// Returns true whenever it completes; every failure reaches the caller as an exception.
    /// Credentials are re-read from the database on each call, even while the cached key is still
    /// valid.
    /// </summary>
    public static bool Recuperar()
    {
      try
      {
        var tokenBody = new TokenBody();
        tokenBody.CarregarConfig();

        if (string.IsNullOrEmpty(Chave))
          ObterNovo(tokenBody);
        else
          Atualizar(tokenBody);

        return true;
      }
      catch (Exception)
      {
        throw;
      }
    }

    private static bool ObterNovo(TokenBody tokenBody)
    {
      try
      {
        var response = Http.Post(string.Format(@"{0}api/autenticar", new ConfiguracaoWSLinear().BaseUrl), JsonConvert.SerializeObject(tokenBody), false);

        // A 401 or 400 is reported as an authentication failure with a support message. Any other
        // non-success status raises an exception carrying the response body, method, numeric
        // status, URI and local time.
        if (response.StatusCode == HttpStatusCode.Unauthorized || response.StatusCode == HttpStatusCode.BadRequest)
        {
          throw new Exception("Ocorreu uma falha na autenticação da conexão com o WSLinear. Por favor, entre em contato com o suporte técnico.");
        }
        else if (!response.IsSuccessStatusCode)
        {
          var erro = string.Format("Erro: {0}\nMétodo: {1}\nCódigo Http: {2}\nUri: {3}\nData/Hora: {4}", response.Content.ReadAsStringAsync().Result, response.RequestMessage.Method, (int)response.StatusCode, response.RequestMessage.RequestUri.AbsoluteUri, LinearMonitorCommons.Helper.FormataData(DateTime.Now, LinearMonitorCommons.DataFormato.MysqlDataHora));
          throw new Exception(erro);
        }

        string json = response.Content.ReadAsStringAsync().Result;

        var result = LinearMonitorCommons.Model.BaseModel.DeserializeJSon<TokenResponse>(json);

        AtribuirChave(result.Valor, result.ExpiraEm);

        return true;
      }
      catch (Exception)
      {
        throw;
      }
    }

    private static bool Atualizar(TokenBody tokenBody)
    {
      try
      {
        // Compares against local time, matching how AtribuirChave sets the expiry.
        if (DateTime.Now > DataHoraFimValidade)
        {
          ObterNovo(tokenBody);
        }

        return true;
      }
      catch (HttpResponseException ex)
      {
        if (ex.Response.StatusCode == HttpStatusCode.Unauthorized)
          return ObterNovo(tokenBody);

        throw;
      }
      catch (Exception)
      {
        throw;
      }
    }

    private static void AtribuirChave(string chave, int expiraEm)
    {
      try
      {
        Chave = chave;
        // The expiry is shortened by one hour so the key is renewed early. For example, expiraEm
        // 7200 keeps the key for 3600 seconds. A lifetime of 3600 or less puts the expiry at or
        // before now, so the next Atualizar fetches a new key.
        DataHoraFimValidade = DateTime.Now.AddSeconds(expiraEm - 3600);
      }
      catch (Exception)
      {
        throw;
      }
    }
  }
}
