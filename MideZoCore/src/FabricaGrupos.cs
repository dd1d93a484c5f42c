/*
 * Brings the stored processing groups in line with the values of the GrupoProcessamento enum: each
 * value reuses the record found by its Id or gets a new one, takes its resolved name as Descricao,
 * and is then written back.
 */
using System.Linq;
using MideZo.Core.Model;
using LinearMonitorCommons;
using LinearMonitorCommons.Model;
using GrupoProcessamento = LinearMonitorCommons.Model.GrupoProcessamento;

namespace MideZo.Core
{
    public class FabricaGrupos
    {
        public void Construir()
        {
            var gruposProcessamentos = EnumHelper.ListarTodos<GrupoProcessamento>();

            var grupos = gruposProcessamentos
                .Select(grupo =>
                {
                    var returnGrupo = Model.GrupoProcessamento.RecuperaGrupo(grupo.Id()) ?? Model.GrupoProcessamento.Criar(grupo);
                    returnGrupo.Descricao = grupo.ResolveName();
                    return returnGrupo;
                })
                .ToList();


            // The whole list is built before the first Gravar call, so every lookup by Id happens
            // before any group is written.
            foreach (var grupo in grupos) grupo.Gravar();
        }
    }
}
