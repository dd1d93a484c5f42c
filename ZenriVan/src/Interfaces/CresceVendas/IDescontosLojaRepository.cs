/*
 * Declares loading a filial's Promocao list for a date range whose start may be null but whose end
 * is required.
 */
using ZenriVan.Models.CresceVendas.V2;
using System;
using System.Collections.Generic;

namespace ZenriVan.Interfaces.CresceVendas
{
    public interface IDescontosLojaRepository
    {
        List<Promocao> BuscarPromocoes(int filial, DateTime? inicio, DateTime fim);
    }
}
