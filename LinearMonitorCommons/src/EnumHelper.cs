/*
 * Extension helpers for enum values: convert a value to its int, list every value of an enum type,
 * and get a display name from its DescriptionAttribute. When no attribute or no matching member
 * exists, the member name is used instead.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Reflection;

namespace LinearMonitorCommons
{
    /// <summary>
    /// Método de extensão para tornar Enum's mais funcionais
    /// </summary>
    public static class EnumHelper
    {
        /// <summary>
        /// Convert.ToInt32 throws OverflowException when the value does not fit in an int, for
        /// example a long-based enum value above int.MaxValue.
        /// </summary>
        public static int ToNumber<TEnum>(this TEnum value) where TEnum : struct, IConvertible
        {
            return Convert.ToInt32(value, CultureInfo.CurrentCulture);
        }

        public static List<TEnum> ListarTodos<TEnum>() where TEnum : struct, IConvertible
        {
            // TEnum must be an enum type; otherwise Enum.GetValues throws ArgumentException.
            return Enum.GetValues(typeof(TEnum)).Cast<TEnum>().ToList();
        }

        public static string ResolveName<TEnum>(this TEnum value) where TEnum : struct, IConvertible
        {
            // Undefined or combined flag values format as "5" or "A, B", which match no member, so
            // the plain text is returned.
            MemberInfo member = value.GetType().GetMember(value.ToString()).FirstOrDefault();

            if (member == null)
            {
                return value.ToString();
            }

            DescriptionAttribute attribute = member
                .GetCustomAttributes(typeof(DescriptionAttribute), false)
                .FirstOrDefault() as DescriptionAttribute;

            return attribute != null ? attribute.Description : value.ToString();
        }
    }
}
