/*
 * Pairs each Permissoes value with a readable name from its Description attribute, falling back to
 * the enum name. CadastrarPermissoes walks every defined value and saves code and description
 * through a new Map per value into wslinear_permissoes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using EvneNex.Data;

namespace DorveTo.Seguranca
{
    public class PermissoesView
    {
        /// <summary>
        /// Private so instances are built only by Criar, which fills both properties.
        /// </summary>
        private PermissoesView() { }

        public Permissoes Permissao { get; set; }

        public string Nome { get; set; }

        public static PermissoesView Criar(Permissoes permissao)
        {
            return new PermissoesView
            {
                Permissao = permissao,
                Nome = PermissoesHelper.ToHumanString(permissao)
            };
        }
    }

    public static class PermissoesHelper
    {
        public static string ToHumanString(this Permissoes permissao)
        {
            // A value with no named member, such as an undefined number, finds nothing here and
            // falls back to ToString.
            var member = permissao.GetType().GetMember(permissao.ToString()).FirstOrDefault();
            if (member != null)
            {
                var attribute = member.GetCustomAttributes(typeof(DescriptionAttribute), false).FirstOrDefault() as DescriptionAttribute;
                if (attribute != null)
                {
                    return attribute.Description;
                }
            }
            return permissao.ToString();
        }

        public static List<Permissoes> ListarTodas()
        {
            return Enum.GetValues(typeof(Permissoes)).Cast<Permissoes>().ToList();
        }

        public static void CadastrarPermissoes()
        {
            foreach (Permissoes enumerator in PermissoesHelper.ListarTodas())
            {
                var map = new Map();
                // The numeric enum value goes to the column marked PrimaryKeyOrNormal, and the
                // readable name to descricao.
                map.Add("codigo_permissao", (int)enumerator, Map.TipoDadoX.Inteiro, Map.TipoKeyX.PrimaryKeyOrNormal);
                map.Add("descricao", enumerator.ToHumanString(), Map.TipoDadoX.VarChar, Map.TipoKeyX.Normal);
                map.Salvar("wslinear_permissoes");
            }

        }
    }
}
