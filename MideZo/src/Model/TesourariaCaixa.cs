/*
 * Maps a row of tes_caixa keyed by numero and offers one direct update that stores a bank cash
 * number in the row's fn5_num column.
 */
using System;
using LinearMonitorCommons.Model;

namespace MideZo.Model
{
    public class TesourariaCaixa : BaseModel
    {
        public long Numero { get; set; }
        public int EmpresaCodigo { get; set; }
        public DateTime Data { get; set; }
        public int ContasReceberNumero { get; set; }
        public int ContasPagarNumero { get; set; }
        public int CaixaBancoNumero { get; set; }
        public int CarteiraCodigo { get; set; }

        public TesourariaCaixa(long numero)
        {
            NomeTabela = "tes_caixa";
            NomeCampoId = "numero";
            Numero = numero;
        }

        /// <summary>
        /// Writes fn5_num for the row whose numero equals Numero and returns true whether or not a
        /// row matched. Any exception from ExecutaQuery propagates to the caller.
        /// </summary>
        public bool AtualizarNumeroCaixaBanco(long caixaBancoCodigo)
        {
            var sql = $"update {NomeTabela} set fn5_num = {caixaBancoCodigo} where {NomeCampoId} = {Numero}";
            ExecutaQuery(sql);
            return true;
        }
    }
}
