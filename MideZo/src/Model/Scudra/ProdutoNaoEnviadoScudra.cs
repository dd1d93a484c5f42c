namespace MideZo.Model.Scudra
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using LinearMonitorCommons.Model;
    using EvneNex.DB;

    public class ProdutoNaoEnviadoScudra : BaseModel
    {
        private const string NOME_TABELA = "produtos_nao_enviados_scudra";

        public long CodigoProduto { get; set; }
        public int CodigoEmpresa { get; set; }

        public static List<ProdutoNaoEnviadoScudra> Todos()
        {
            try
            {
                List<ProdutoNaoEnviadoScudra> list = new List<ProdutoNaoEnviadoScudra>();

                string query = $"select codigo_produto, codigo_empresa from produtos_nao_enviados_scudra order by id";
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                using (IDataReader data = DBHelper.RecuperaReader(query, conexao))
                {

                    while (data.Read())
                    {
                        ProdutoNaoEnviadoScudra produto = new ProdutoNaoEnviadoScudra
                        {
                            CodigoProduto = data.GetInt32(data.GetOrdinal("codigo_produto")),
                            CodigoEmpresa = data.GetInt32(data.GetOrdinal("codigo_empresa")),
                        };

                        list.Add(produto);
                    }

                }

                return list;
            }
            catch (Exception)
            {
                throw;
            }
        }

        public void Integrar()
        {
            try
            {
                using (IDbConnection conexao = DBHelper.ConexaoBD(BancoConexao.velrivel))
                {
                    // The procedure and the id lookup share one connection, so the auto-increment
                    // id read next comes from that same connection.
                    BaseModel.ExecutaQuery($"call proc_scudra_produto_inserir_atualizar({CodigoProduto},{CodigoEmpresa})", conexao);
                    long idAutoIncrement = RecuperaAutoIncrementID(conexao);
                    EntidadeIntegracao entidadeIntegracao = EntidadeIntegracao.RecuperaPeloId(idAutoIncrement, CodigoProduto, CodigoEmpresa);
                    // When no matching entity-1 row is found, nothing is removed and the product
                    // stays waiting for the next pass.
                    if (entidadeIntegracao != null)
                    {
                        // The waiting row is removed before the send. If the send throws, this
                        // table no longer lists the product, but the scudra_logs row, still
                        // without an error, remains visible to TodasPendentes.
                        this.Excluir();
                        var response = entidadeIntegracao.Integrar();
                        if (response.IsSuccessStatusCode)
                        {
                            entidadeIntegracao.ExcluirDaFila();
                        }
                        else
                        {
                            entidadeIntegracao.RegistrarErro(response);
                        }
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        private void Excluir()
        {
            try
            {
                BaseModel.ExecutaQuery($"delete from {NOME_TABELA} where codigo_produto = {this.CodigoProduto} and codigo_empresa = {this.CodigoEmpresa}");
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
