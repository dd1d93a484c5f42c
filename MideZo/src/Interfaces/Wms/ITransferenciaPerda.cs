/*
 * Exposes read-only integer codes and a date that describe one transfer; none of its members has a
 * setter.
 */
using System;

namespace MideZo.Interfaces.Wms
{
    public interface ITransferenciaPerda
    {
        int Cod_Empresa { get; }
        int Us_Cod { get; }
        int Cc_Cod { get; }
        int Cod_Motivo { get; }
        DateTime Data_Transferencia { get; }
    }
} 
