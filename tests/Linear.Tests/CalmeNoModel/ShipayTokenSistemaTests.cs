using System;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using CalmeNo.Criptografia;
using CalmeNo.Interfaces;
using GalvaLia.Data.Model;
using Linear.Tests.CyviVia;
using Xunit;

namespace Linear.Tests.CalmeNoModel
{
    /// <summary>
    /// The system-level Shipay token of the register (pdvsysauth), kept in row 1 of
    /// shipay_sysauth_tokens in cfe.db3.
    /// </summary>
    public class ShipayTokenSistemaTests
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
        public void Recuperar_ComParGravadoVencido_PedeUmNovoEOReusaDepois()
        {
            Environment.SetEnvironmentVariable("CALMENO_CRIPTOGRAFIA_SENHA", "senha-dos-testes");
            Environment.SetEnvironmentVariable("CALMENO_CRIPTOGRAFIA_SALT", "sal-dos-testes");
            using (var provedor = new ProvedorLocal())
            {
                Plu("create table if not exists integracao (nome_integracao text, filial int, client_id text, client_secret text, base_url text)");
                Plu("insert into integracao values ('SHIPAY', 9105, 'acesso-loja', 'segredo-loja', '" + provedor.Url + "')");
                BaseModel.ExecutaQueryCfe("CREATE TABLE IF NOT EXISTS shipay_sysauth_tokens (id INT(11) NOT NULL, acess_token MEDIUMTEXT NULL, refresh_token MEDIUMTEXT NULL, PRIMARY KEY (id))");
                BaseModel.ExecutaQueryCfe("CREATE TABLE IF NOT EXISTS `shipay_configuracoes` (`id` INT(11) NOT NULL, `timeot_refresh_minutos` INT(11) NOT NULL, PRIMARY KEY (`id`))");
                BaseModel.ExecutaQueryCfe("INSERT OR IGNORE INTO shipay_configuracoes VALUES (1, 200)");
                // A pair left by an earlier run, which the provider no longer accepts.
                BaseModel.ExecutaQueryCfe("replace into shipay_sysauth_tokens values (1, '" + CriptografiaHelper.Criptografar("sys-velho") + "', '" + CriptografiaHelper.Criptografar("ref-velho") + "')");
                provedor.Rotas["POST /pdvsysauth"] = (200, "{\"access_token\":\"sys-novo\",\"refresh_token\":\"ref-novo\"}");
                try
                {
                    var tipo = typeof(CriptografiaHelper).Assembly.GetType("CalmeNo.Model.Shipay.Autenticacao.TokenShipaySysauth");
                    var token = (IToken)Activator.CreateInstance(tipo, 9105);

                    token.Recuperar();
                    token.Recuperar();

                    Assert.Equal("sys-novo", token.Chave);
                    Assert.Single(provedor.Recebidos, r => r.Rota == "POST /pdvsysauth");
                }
                finally
                {
                    BaseModel.ExecutaQueryCfe("delete from shipay_sysauth_tokens where id = 1");
                    Plu("delete from integracao where nome_integracao = 'SHIPAY' and filial = 9105");
                }
            }
        }
    }
}
