/*
 * Writes timestamped task messages to scanntech_preco_regiao_log and removes old entries.
 * RegistrarLog builds an entry stamped at construction time and saves it through BaseModel. The id
 * that comes back is kept on the instance. LimparTabelaDeLog deletes rows by date alone.
 */
using LinearMonitorCommons.Model;
using System;
using System.Collections.Generic;

namespace MideZo.Model.Scanntech
{
    public class ScanntechPrecoRegiaoLog : BaseModel
    {
        //-------------------------Construtor

        public ScanntechPrecoRegiaoLog(string textoLog)
        {
            NomeTabela = "scanntech_preco_regiao_log";
            NomeCampoId = "id";
            // The database generates id, and GravarLog reads the new value back from Salvar.
            IdAutoIncrement = true;
            this.Descricao_Tarefa = textoLog;
            // Local time at construction, not at the moment of saving.
            this.Data_Hora_Tarefa = DateTime.Now;
        }

        //-------------------------

        //-------------------------Campos

        public string Descricao_Tarefa { get; set; }
        public DateTime Data_Hora_Tarefa { get; set; }


        //-------------------------
        public void GravarLog()
        {
            this.campos = MapearCampos();
            // Keeps the value Salvar returns as this entry's Id.
            this.Id = base.Salvar(this);
        }
        public void Atualizar(string criterio = "")
        {
            this.campos = MapearCampos();
            base.Salvar(this, criterio);
        }

        public void AlimentaValoresCorrentes()
        {
            this.camposCorrentes = MapearCampos();
        }

        private List<Campo> MapearCampos()
        {
            return new List<Campo>() { 
                new Campo("id", this.Id, "Integer"),
                new Campo("descricao_tarefa", this.Descricao_Tarefa, "String"),
                new Campo("data_hora_tarefa", this.Data_Hora_Tarefa, "DateTime")
            };
        }

        /// <summary>
        /// Método que limpa registros mais antigos que 30 dias
        /// </summary>
        public static void LimparTabelaDeLog()
        {
            // CURDATE() - INTERVAL 30 DAY is midnight thirty days back, and a DATETIME compares
            // against it as that midnight. A run at any hour on day 31 therefore keeps every entry
            // from day 1, 00:00 onward.
            ExecutaQuery("DELETE FROM scanntech_preco_regiao_log WHERE data_hora_tarefa < CURDATE() - INTERVAL 30 DAY;");
        }

        public static void RegistrarLog(string texto)
        {
            // A one-call shortcut: build the entry and save it at once.
            ScanntechPrecoRegiaoLog log = new ScanntechPrecoRegiaoLog(texto);
            log.GravarLog();
        }
    }
}
