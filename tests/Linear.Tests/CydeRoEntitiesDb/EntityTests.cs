using System;
using System.Linq;
using CydeRo.Entities;
using EvneNex.DB;
using MySql.Data.MySqlClient;
using Xunit;

namespace Linear.Tests.CydeRoEntitiesDb
{
    public class EntityTests
    {
        private static readonly DateTime Mes = new DateTime(1999, 1, 15);

        private static MySqlConnection Abrir()
        {
            // A conexão do programa (EvneNex), com servidor, porta, usuário e banco do VelriVel.ini do repositório.
            var con = (MySqlConnection)DBHelper.ConexaoBD(BancoConexao.velrivel);
            // Tabela do mês de teste com as colunas que o programa cria para wslinearMMyy_arqs
            using (var cmd = new MySqlCommand(@"CREATE TABLE IF NOT EXISTS wslinear0199_arqs (
                id INT(10) NOT NULL AUTO_INCREMENT, data DATE NULL, datamov DATE NULL, hora VARCHAR(10) NOT NULL DEFAULT '',
                datahora_rec_ws VARCHAR(25) NULL, NomeArq VARCHAR(80) NOT NULL DEFAULT '', caixa INT(4) NOT NULL DEFAULT 0,
                rv INT(10) NOT NULL DEFAULT 0, num_nfce INT(10) NOT NULL DEFAULT 0, serie INT(3) NOT NULL DEFAULT 0,
                loja INT(3) NOT NULL DEFAULT 0, cpfcnpj VARCHAR(20) NOT NULL DEFAULT '0', vlrNFCe DECIMAL(16,3) NOT NULL DEFAULT 0,
                tipo_arq INT(2) NOT NULL DEFAULT 0, status_arq INT(2) NOT NULL DEFAULT 0, info_arq VARCHAR(50) NOT NULL DEFAULT '',
                info2_arq VARCHAR(50) NOT NULL DEFAULT '', chaveNFe VARCHAR(50) NOT NULL DEFAULT '', WsCstat INT(3) NOT NULL DEFAULT 0,
                WsxMotivo VARCHAR(300) NOT NULL DEFAULT '', NFeDevol INT(9) NOT NULL DEFAULT 0, WsdhRecbto VARCHAR(30) NOT NULL DEFAULT '',
                WsNProt_trans VARCHAR(30) NOT NULL DEFAULT '', WsNprot_canc VARCHAR(30) NOT NULL DEFAULT '', PathFile VARCHAR(512) NOT NULL DEFAULT '',
                idGED INT(9) NOT NULL DEFAULT 0, StatusGED INT(1) NOT NULL DEFAULT 0, QtdRej INT(3) NOT NULL DEFAULT 0,
                check_rx INT(1) NOT NULL DEFAULT 0, cod_mod INT(3) NOT NULL DEFAULT 65, XMLNFCE LONGTEXT NULL,
                XMLNFCE_CANC LONGTEXT NULL, XMLNFCE_INUT LONGTEXT NULL, PRIMARY KEY (id), UNIQUE INDEX chaveNFe (chaveNFe))", con))
                cmd.ExecuteNonQuery();
            return con;
        }

        private static CydeRoArqs Nota(MySqlConnection con, string chave, int numero, int status) => new CydeRoArqs(Mes, con)
        {
            Data = Mes.Date, Datamov = Mes.Date, Hora = "10:00:00", Datahora_Rec_Ws = "1999-01-15 10:00:01",
            NomeArq = "NFCe" + chave + ".xml", Caixa = 7, Rv = numero, Num_Nfce = numero, Serie = 1, Loja = 901,
            Cpfcnpj = "0", VlrNFCe = 12.5m, Tipo_Arq = 1, Status_Arq = status, Info_Arq = "", Info2_Arq = "",
            ChaveNFe = chave, WsxMotivo = "", WsdhRecbto = "", WsNProt_Trans = "", WsNprot_Canc = "", PathFile = "", Cod_Mod = 65
        };

        [Fact]
        public void CydeRoArqs_InsereAtualizaDiferencasEBuscaNaTabelaDoMes()
        {
            var numero = new Random().Next(100000, 999999);
            var chave = "35990112345678000190650010" + numero.ToString("000000000");
            using (var con = Abrir())
            {
                try
                {
                    Assert.Equal("wslinear0199_arqs", Nota(con, chave, numero, 3).NomeTabela);
                    Nota(con, chave, numero, 3).Inserir();
                    var mudanca = Nota(con, chave, numero, 5);
                    mudanca.WsCstat = 100;
                    mudanca.WsxMotivo = "Autorizado o uso da NF-e";
                    mudanca.InserirOuAtualizarDiferencas();

                    var lidas = new CydeRoArqs(Mes, con) { ChaveNFe = chave }.Buscar();
                    var lida = Assert.Single(lidas);
                    Assert.Equal(5, lida.Status_Arq);
                    Assert.Equal(100, lida.WsCstat);
                    Assert.Equal("Autorizado o uso da NF-e", lida.WsxMotivo);
                    Assert.Equal(12.5m, lida.VlrNFCe);
                    Assert.Equal(Mes.Date, lida.Data);
                }
                finally
                {
                    using (var cmd = new MySqlCommand("delete from wslinear0199_arqs where chaveNFe = @chave", con))
                    {
                        cmd.Parameters.AddWithValue("@chave", chave);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
        }

        [Fact]
        public void CydeRoArqs_BuscaPeloIdGerado()
        {
            var numero = new Random().Next(100000, 999999);
            var chave = "35990112345678000190650020" + numero.ToString("000000000");
            using (var con = Abrir())
            {
                try
                {
                    Nota(con, chave, numero, 3).Inserir();
                    var id = new CydeRoArqs(Mes, con) { ChaveNFe = chave }.Buscar().Single().Id;
                    // Como a gravação do procNFe confere o registro depois de gravá-lo
                    Assert.Equal(chave, Assert.Single(new CydeRoArqs(Mes, con) { Id = id }.Buscar()).ChaveNFe);
                }
                finally
                {
                    using (var cmd = new MySqlCommand("delete from wslinear0199_arqs where chaveNFe = @chave", con))
                    {
                        cmd.Parameters.AddWithValue("@chave", chave);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
        }

        [Fact]
        public void CydeRoArqs_BuscaSemCriterioLeATabelaDoMes()
        {
            var numero = new Random().Next(100000, 999999);
            var chave = "35990112345678000190650030" + numero.ToString("000000000");
            using (var con = Abrir())
            {
                try
                {
                    var nota = Nota(con, chave, numero, 3);
                    nota.Loja = 9741;
                    nota.Inserir();
                    // Nenhum campo preenchido: nenhum critério, todas as notas da tabela do mês
                    Assert.Contains(new CydeRoArqs(Mes, con).Buscar(), a => a.ChaveNFe == chave);
                }
                finally
                {
                    using (var cmd = new MySqlCommand("delete from wslinear0199_arqs where chaveNFe = @chave", con))
                    {
                        cmd.Parameters.AddWithValue("@chave", chave);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
        }

        [Fact]
        public void RegionalWindowsOptions_GravaOTamanhoDePapelDaRegiao()
        {
            var cultura = System.Threading.Thread.CurrentThread.CurrentCulture;
            try
            {
                // Os Estados Unidos usam o papel Carta (1); o Brasil, o A4 (9).
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("pt-BR");
                Assert.True(CydeRoArqs.RegionalWindowsOptions("en-US"));
                Assert.Equal("1", Microsoft.Win32.Registry.GetValue(@"HKEY_CURRENT_USER\Control Panel\International", "iPaperSize", null));
            }
            finally
            {
                // Volta a configuração regional que o programa grava: pt-BR.
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");
                CydeRoArqs.RegionalWindowsOptions();
                System.Threading.Thread.CurrentThread.CurrentCulture = cultura;
            }
        }

        [Fact]
        public void CydeRoFxInut_InsereEBuscaFaixa()
        {
            var filial = new Random().Next(500, 999);
            using (var con = Abrir())
            {
                try
                {
                    new CydeRoFxInut(con) { Data = Mes.Date, Caixa = 3, Serie = 1, Filial = filial, NumINI = 10, NumFIM = 12, nProt = "135990000000001", Mes_Salto = "01/1999" }.Inserir();
                    var faixa = new CydeRoFxInut(con) { Filial = filial, Caixa = 3 }.Buscar().Single();
                    Assert.Equal(10, faixa.NumINI);
                    Assert.Equal(12, faixa.NumFIM);
                    Assert.Equal("135990000000001", faixa.nProt);
                }
                finally
                {
                    using (var cmd = new MySqlCommand("delete from cydero_fxinut where Filial = @filial", con))
                    {
                        cmd.Parameters.AddWithValue("@filial", filial);
                        cmd.ExecuteNonQuery();
                    }
                }
            }
        }
    }
}
