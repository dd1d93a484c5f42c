using System;
using System.Collections.Generic;
using EvneNex.DB;
using MySql.Data.MySqlClient;

namespace Linear.Tests.ZenriVanIntegracoes
{
    /// <summary>Acesso direto ao velrivel local para preparar e conferir as linhas dos testes.</summary>
    internal static class Banco
    {
        // A conexão do programa (EvneNex), com servidor, porta, usuário e banco do VelriVel.ini do repositório.
        private static MySqlConnection Abrir() => (MySqlConnection)DBHelper.ConexaoBD(BancoConexao.velrivel);

        public static int Executar(string sql, params (string, object)[] parametros)
        {
            using (var con = Abrir())
            using (var cmd = new MySqlCommand(sql, con))
            {
                foreach (var (nome, valor) in parametros) cmd.Parameters.AddWithValue(nome, valor);
                return cmd.ExecuteNonQuery();
            }
        }

        public static List<Dictionary<string, object>> Ler(string sql, params (string, object)[] parametros)
        {
            var linhas = new List<Dictionary<string, object>>();
            using (var con = Abrir())
            using (var cmd = new MySqlCommand(sql, con))
            {
                foreach (var (nome, valor) in parametros) cmd.Parameters.AddWithValue(nome, valor);
                using (var r = cmd.ExecuteReader())
                    while (r.Read())
                    {
                        var linha = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                        for (int i = 0; i < r.FieldCount; i++) linha[r.GetName(i)] = r.GetValue(i);
                        linhas.Add(linha);
                    }
            }
            return linhas;
        }

        /// <summary>A linha da integração desta filial de teste aponta para o servidor local.</summary>
        public static void Integracao(string nome, int filial, string versao, string baseUrl, string clientId, string token)
        {
            Executar("replace into integracao (nome_integracao, filial, id_integracao, base_url, habilitado, client_id, client_secret, token, username, pwd, versao) " +
                     "values (@nome, @filial, 0, @url, 1, @cid, '', @token, '', '', @versao)",
                ("@nome", nome), ("@filial", filial), ("@url", baseUrl), ("@cid", clientId), ("@token", token), ("@versao", versao));
        }
    }
}
