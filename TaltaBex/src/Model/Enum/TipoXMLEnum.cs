using System;

namespace TaltaBex.Model.Enum
{
    /// <summary>
    /// ValidacaoCFe.ValidarCFe checks only Autorizacao and Cancelamento, so Inutilizacao passes
    /// unchecked.
    /// </summary>
    public enum TipoXMLEnum
    {
        Autorizacao = 1,
        Cancelamento = 2,
        Inutilizacao = 3,
        // The authorised CF-e (CFeProc) as the SAT callers name it.
        ProcCFe = Autorizacao
    }
}
