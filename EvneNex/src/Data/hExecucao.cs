/*
 * Holds one Map save's outcome: success flag, auto-increment id, executed SQL text and any
 * exception.
 */
using System;
using System.Text;

namespace EvneNex.Data
{
    public class hExecucao 
    {
        public bool isAutoIncrement { get; set; }

        public bool ExecutadocomExito { get; set; }

        public long LastId { get; set; }

        public StringBuilder QueryExecucao { get; set; }

        public Exception Exception { get; set; }
    }
}
