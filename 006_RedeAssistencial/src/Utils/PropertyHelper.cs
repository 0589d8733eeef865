using System;
using System.Linq.Expressions;

namespace RedeAssistencial.Utils
{
    public static class PropertyHelper
    {
        /// <summary>
        /// "Classe.Propriedade" for <c>() => Propriedade</c>: the key under which the StringProvider
        /// holds the property's display name, e.g. "Restricao.Cnes".
        /// </summary>
        public static string ClassAndPropertyName<T>(Expression<Func<T>> propriedade)
        {
            var membro = (MemberExpression)propriedade.Body;
            return $"{membro.Member.DeclaringType.Name}.{membro.Member.Name}";
        }
    }
}
