using EvneNex.Data;
using EvneNex.DB;
using Xunit;
using static EvneNex.Data.Map;

namespace Linear.Tests.EvneNexCore
{
    [Collection("EvneNex banco")]
    public class MapTests
    {
        [Fact]
        public void Salvar_IncluiLinhaEGravaAnexoBinario()
        {
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            {
                DBHelper.ExecutaInstrucaoSQL("create table if not exists core_map_anexo (id int not null, nome varchar(30) not null default '', arquivo longblob null, primary key (id))", conexao, true);
                DBHelper.ExecutaInstrucaoSQL("delete from core_map_anexo where id = 7", conexao, true);
            }

            var anexo = new byte[] { 0, 1, 2, 250, 255 };
            var map = new Map();
            map.Add("id", 7, TipoDadoX.int_, TipoKeyX.isKey);
            map.Add("nome", "versao 7");
            map.Add("arquivo", anexo, TipoDadoX.blobArrayBytes_);
            Assert.True(map.Salvar("core_map_anexo").ExecutadocomExito);

            using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            using (var leitor = DBHelper.RecuperaReader("select nome, arquivo from core_map_anexo where id = 7", conexao))
            {
                Assert.True(leitor.Read());
                Assert.Equal("versao 7", leitor.GetString(0));
                Assert.Equal(anexo, (byte[])leitor["arquivo"]);
            }
        }

        [Fact]
        public void Salvar_GravaNumeroCurtoComoNumero()
        {
            using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            {
                DBHelper.ExecutaInstrucaoSQL("create table if not exists core_map_curto (id int not null, qtd smallint not null default 0, primary key (id))", conexao, true);
                DBHelper.ExecutaInstrucaoSQL("delete from core_map_curto where id = 7", conexao, true);
            }

            var map = new Map();
            map.Add("id", 7, TipoDadoX.int_, TipoKeyX.isKey);
            map.Add("qtd", (short)5);
            Assert.True(map.Salvar("core_map_curto").ExecutadocomExito);

            using (var conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
            using (var leitor = DBHelper.RecuperaReader("select qtd from core_map_curto where id = 7", conexao))
            {
                Assert.True(leitor.Read());
                Assert.Equal(5, System.Convert.ToInt32(leitor["qtd"]));
            }
        }
    }
}
