using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using CalmeNo.Model.ITI;
using CalmeNo.Model.ITI.Classes;
using Linear.Tests.CyviVia;
using Xunit;

namespace Linear.Tests.CalmeNoModel
{
    /// <summary>
    /// The ITI transaction list of the register: the query the provider receives.
    /// </summary>
    public class ITITransacoesTests
    {
        private static void Plu(string sql)
        {
            SQLiteNativo.Garantir();
            using (var conexao = new SQLiteConnection("Data Source=" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "plu.db3") + ";Version=3;"))
            {
                conexao.Open();
                new SQLiteCommand(sql, conexao).ExecuteNonQuery();
            }
        }

        [Fact]
        public void TransacaoInformacoes_ComStatus_PedeSoAsTransacoesDoStatus()
        {
            var tcp = new TcpListener(IPAddress.Loopback, 0);
            tcp.Start();
            var url = $"http://127.0.0.1:{((IPEndPoint)tcp.LocalEndpoint).Port}/api/";
            tcp.Stop();
            var pedidos = new List<string>();
            using (var ouvinte = new HttpListener())
            {
                ouvinte.Prefixes.Add(url);
                ouvinte.Start();
                new Thread(() =>
                {
                    while (ouvinte.IsListening)
                    {
                        HttpListenerContext ctx;
                        try { ctx = ouvinte.GetContext(); } catch { return; }
                        lock (pedidos) pedidos.Add(ctx.Request.RawUrl);
                        var corpo = Encoding.UTF8.GetBytes("{\"access_token\":\"itk-1\"}");
                        ctx.Response.OutputStream.Write(corpo, 0, corpo.Length);
                        ctx.Response.Close();
                    }
                }) { IsBackground = true }.Start();
                Plu("create table if not exists integracao (nome_integracao text, filial int, client_id text, client_secret text, base_url text)");
                Plu("delete from integracao where nome_integracao = 'ITI'");
                Plu("insert into integracao values ('ITI', 1, 'cliente-iti', 'segredo-iti', '" + url + "')");
                try
                {
                    object retorno = null;
                    Assert.True(new clsITI().ITI_Transacao_Informacoes(new Dados_Base { ApiKey = "chave", id_client = "c1", id_contrato = "k1" }, "2025-08-01", "2025-08-02", ref retorno, "aprovada"));

                    var consulta = pedidos.Single(p => p.StartsWith("/api/pagamentos_iti/v1/clientes/c1/contratos/k1/transacoes?"));
                    Assert.Contains("&status=aprovada", consulta);
                }
                finally
                {
                    Plu("delete from integracao where nome_integracao = 'ITI'");
                }
            }
        }
    }
}
