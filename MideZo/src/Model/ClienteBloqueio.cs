/*
 * Records a block on a customer in cg1_bloqueio and then marks that customer in cg1 with cg1_ativo
 * = 1. The two-argument constructor fills the customer and reason, and Gravar writes both tables.
 */
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using System;

namespace MideZo.Model
{
    public class ClienteBloqueio : BaseModel
    {
        public long Numero { get; set; }
        public int Empresa { get; set; }
        public long CodCliente { get; set; }
        public DateTime Data { get; set; }
        public int Tipo { get; set; }
        public string Motivo { get; set; }
        public string Usario { get; set; }

        public ClienteBloqueio() : base()
        {
            NomeTabela = "cg1_bloqueio";
            NomeCampoId = "numero";
            IdAutoIncrement = true;
            Tipo = 1;
        }

        public ClienteBloqueio(long codCliente, string motivo) : this()
        {
            CodCliente = codCliente;
            Motivo = motivo;
        }

        public bool Gravar()
        {
            campos.Clear();
            // Company 1 and the current time are written for every row. The Empresa and Data
            // properties are not read.
            campos.Add(new Campo("empresa", 1, "Integer"));
            campos.Add(new Campo("cg1_cod", CodCliente, "Integer"));
            campos.Add(new Campo("data", Helper.FormataData(DateTime.Now, 0)));
            campos.Add(new Campo("tipo", Tipo));
            campos.Add(new Campo("motivo", Motivo));
            campos.Add(new Campo("usuario", Usario));

            Id = Salvar(this);

            // The cg1 update runs whatever Salvar returned, so a customer can be changed even when
            // the block row got no key.
            InativarCliente();

            return Id > 0;
        }

        private void InativarCliente()
        {
            EvneNex.DB.DBHelper.ExecutaInstrucaoSQL("update cg1 set cg1_ativo = 1 where cg1_cod = " + CodCliente, false);
        }
    }
}
