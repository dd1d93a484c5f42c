/*
 * Reads the company list from the empresa table through the data access layer resolved at
 * construction.
 */
using MideZo.Models.Geral;
using EvneNex.ConcentradorNet.Interface;
using EvneNex.Controller;
using EvneNex.Interface;
using System.Collections.Generic;

namespace EvneNex.ConcentradorNet.Controller
{
    public class UtilConcentradorController : IUtilConcentradorController
    {
        private readonly IDalController _dalController;
        private readonly IDBHelperController _helperController;

        public UtilConcentradorController()
        {
            _dalController = ServiceInjector.RecuperaServico<IDalController>();
            _helperController = ServiceInjector.RecuperaServico<IDBHelperController>();
        }

        public List<MEmpresa> RecuperaEmpresas()
        {
            // The emp_codigo > -1 criterion keeps every company with a code of zero or more; the
            // call blocks until the async read finishes.
            return _dalController.RecuperaListaAsync<MEmpresa>("empresa", $"emp_codigo >-1").Result;
        }
    }
}
