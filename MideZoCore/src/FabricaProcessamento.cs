/*
 * Finds processing types by reflection, instantiates and configures them, and keeps the database
 * in step with them. RecuperaProcessamentos scans loaded non-dynamic assemblies for sealed,
 * concrete BaseProcessamento subclasses. InstanciaProcessamentos turns those types into configured
 * instances keyed by Id. Construir then saves or refreshes each released processamento with its
 * group links and deletes the unreleased ones. TentarInstanciar and RecuperaProcessamento look up
 * a single type by its full name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using MideZo.Core.Model;
using MideZo.Core.Modules.Processamentos;
using LinearMonitorCommons.Model;

namespace MideZo.Core
{
    public class FabricaProcessamento
    {
        public void Construir()
        {
            // SortedList orders entries by Id, so processamentos are persisted in ascending Id
            // order.
            var processamentos = InstanciaProcessamentos();

            foreach (var processamento in processamentos)
            {
                ConstruirProcessamento(processamento.Value);
            }
        }

        private void ConstruirProcessamento(BaseProcessamento processamentoBase)
        {
            // Liberado is checked on every run, so a processamento that is no longer released has
            // its record removed.
            if (processamentoBase.Liberado())
            {
                var processamento = Model.Processamento.Criar(processamentoBase);
                // An existing record only has its reference refreshed, a new one is saved; in both
                // cases the group relations are written afterwards.
                if (Model.Processamento.Existe(processamento)) processamento.AtualizaReferencia();
                else processamento.Salvar();
                SalvarRelacoes(processamento);
            }
            else
            {
                Model.Processamento.Excluir(processamentoBase);
            }
        }

        private void SalvarRelacoes(Model.Processamento processamento)
        {
            // Select is lazy, so each group's Id is read as the loop below walks it.
            var grupos = processamento.Grupos.Select(grupo => grupo.Id());

            foreach (var idGrupo in grupos) Model.ProcessamentoGrupo.GravarRelacionamento(idGrupo, processamento.IdProcessamento);
        }

        public static List<BaseProcessamento> ListarProcessamentos()
        {
            return InstanciaProcessamentos().Values.ToList();
        }

        /// <summary>
        /// Tenta instanciar um processamento a partir da fullname
        /// </summary>
        /// <param name="fullName"></param>
        public static BaseProcessamento TentarInstanciar(string fullName)
        {
            try
            {
                // Matching is an exact, case-sensitive comparison of full names; no match gives
                // null.
                var tProcessamento = RecuperaProcessamentos().FirstOrDefault(p => p.FullName != null && p.FullName.Equals(fullName));

                if (tProcessamento != null)
                {
                    // Needs a public parameterless constructor; unlike InstanciaProcessamentos,
                    // OnConfigure is not called here.
                    return (BaseProcessamento)Activator.CreateInstance(tProcessamento);
                }

                return null;
            }
            catch
            {
                throw;
            }
        }

        private static SortedList<int, BaseProcessamento> InstanciaProcessamentos()
        {
            try
            {
                var tiposProcessamento = RecuperaProcessamentos().ToList();
                var processamentosInstanciados = new SortedList<int, BaseProcessamento>();

                foreach (var tipoProcessamento in tiposProcessamento)
                {
                    try
                    {
                        // Any type whose constructor or OnConfigure throws is skipped by the empty
                        // catch below.
                        var processamento = (BaseProcessamento)Activator.CreateInstance(tipoProcessamento);
                        processamento.OnConfigure();
                        // SortedList.Add throws on a duplicate key, so when two types report the
                        // same Id only the first one found is kept.
                        processamentosInstanciados.Add(processamento.Id(), processamento);
                    }
                    catch
                    {
                    }
                }

                return processamentosInstanciados;
            }
            catch
            {
                throw;
            }
        }

        private static IEnumerable<Type> RecuperaProcessamentos()
        {
            try
            {
                // Only sealed concrete types count: an unsealed subclass is never discovered. An
                // assembly whose types cannot be loaded makes GetTypes throw, and that exception
                // reaches the caller.
                var processamentos =
                  from a in AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic)
                  from t in a.GetTypes()
                  where typeof(BaseProcessamento).IsAssignableFrom(t)
                      && !t.IsAbstract && !t.IsInterface && t.IsSealed
                  select t;

                // The query is deferred, so each enumeration scans the assemblies again.
                return processamentos.Distinct();
            }
            catch
            {
                throw;
            }
        }

        public static Type RecuperaProcessamento(string fullName)
        {
            // First throws InvalidOperationException when no type matches, where TentarInstanciar
            // returns null.
            var processamento = (from p in RecuperaProcessamentos()
                                 where p.FullName != null && p.FullName.Equals(fullName)
                                 select p).First();

            return processamento;
        }
    }
}
