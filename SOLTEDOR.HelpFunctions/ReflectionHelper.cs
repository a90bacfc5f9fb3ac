using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using NLog;

namespace SOLTEDOR.HelpFunctions.Tools
{
    /// <summary>
    /// Hilfsmethode die mir den Typen sucht der ein angegebenes Interface implementiert.
    /// Außerdem liefert dieser die Liste dieser Typen zurück plus die Eigenschaft die eine angegebenes Attribut hat in diesem Typen.
    /// </summary>
    public static class ReflectionHelper
    {
        public static IEnumerable<Type> GetAllTypesImplementingInterface<TInterface>(IEnumerable<Assembly> searchAssemblies)
        {
            // Matches interfaces by simple name only, so a same-named interface from another
            // namespace also counts; GetTypes can throw ReflectionTypeLoadException.
            return searchAssemblies.SelectMany(s => s.GetTypes())
                .Where(t => t.GetInterface(typeof(TInterface).Name) != null && t.IsClass);
        }

        private static IEnumerable<PropertyInfo> GetAllPropertiesWithAttribute<TAttribute>(IEnumerable<Type> searchTypes)
        {
            // Only public instance properties are searched; inherited attributes count.
            return (from type in searchTypes
                    from propertyInfo in type.GetProperties()
                    where Attribute.IsDefined(propertyInfo, typeof(TAttribute))
                    select propertyInfo);
        }

        public static IEnumerable<PropertyInfo> GetPropertiesWithAttributeImplementingInterface<TAttribute, TInterface>(IEnumerable<Assembly> searchAssemblies)
        {
            var res = GetAllPropertiesWithAttribute<TAttribute>(GetAllTypesImplementingInterface<TInterface>
                                                                     (searchAssemblies));
            return res;
        }

        public static IEnumerable<Type> GetAllTypesWithAttribute<TAttribute>(IEnumerable<Assembly> searchAssemblies)
        {
            return (from assembly in searchAssemblies
                    from t in assembly.GetTypes()
                    where t.GetCustomAttributes(typeof(TAttribute), false).Any()
                    select t);
        }

        /// <summary>
        /// Diese Methode liefert für ein Lambda-Funktion/Ausdruck den Namen der Property dessen Zugriff es verwendet.
        /// Da die Methode über Expressions arbeitet, kann nur auf den primären Attributname und den dazugehörigen
        /// Settern/Gettern zugegriffen werden - Z.B.:
        /// Text1.Text[0] -> Es wird nur Textproperty zurückgegeben.
        /// 
        /// Bsp.:
        /// // für TextBox1.Text
        /// string strPropName = ReflectionHelper.GetPropertyName<MyForm>(x => x.TextBox1.Text);
        /// strPropName = "Text"
        /// </summary>
        public static string GetPropertyName<T>(Expression<Func<T, object>> propExpression)
        {
            return GetPropertyInfo<T>(propExpression).Name;
        }

        /// <summary>
        /// Diese Methode liefert für ein Lambda-Funktion/Ausdruck den primären Member(Name der Property) dessen Zugriff es verwendet.
        /// Da die Methode über Expressions arbeitet, kann nur auf den primären Attributname und den dazugehörigen
        /// Settern/Gettern zugegriffen werden - Z.B.:
        /// Text1.Text[0] -> Es wird nur Textproperty zurückgegeben.
        /// 
        /// Bsp.:
        /// // für TextBox1.Text
        /// string strPropName = ReflectionHelper.GetPropertyName<MyForm>(x => x.TextBox1.Text);
        /// strPropName = "Text"
        /// </summary>
        public static MemberInfo GetPropertyInfo<T>(Expression<Func<T, object>> propExpression)
        {
            // Only the outermost member is returned, so x => x.A.B gives B; method calls and
            // indexers are rejected. A value-type property comes boxed, inside a Convert.
            var memberEx = ((propExpression.Body as UnaryExpression)?.Operand ?? propExpression.Body) as MemberExpression;
            if (memberEx == null)
            {
                throw new ArgumentException("Im Lambda-Ausdruck dürfen nur Properties verwendet werden.");
            }

            return memberEx.Member;
        }

    }
}
