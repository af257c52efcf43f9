using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace ValbeTo
{
    public class ReflectionFunctions
    {
        //find a method from a type
        public static bool checkProperty(object objectt, string propertyy)
        {
            // Looks up a public method, not a property, by exact name. Throws
            // NullReferenceException if objectt is null, and AmbiguousMatchException if the name
            // is overloaded.
            return objectt.GetType().GetMethod(propertyy) != null;
        }


        /// <summary>
        /// Gibt alle Typen zurück, die von der T-Klasse abgeleitet wurden. T selber wird im Ergebnis nicht angezeigt.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public static List<Type> FindAllDerivedTypes<T>()
        {
            // Searches only the assembly that declares T.
            return FindAllDerivedTypes<T>(Assembly.GetAssembly(typeof(T)));
        }

        /// <summary>
        /// Gibt alle Typen zurück, die von der T-Klasse abgeleitet sind.T selber wird im Ergebnis nicht angezeigt.
        /// <paramref name="assembly">Assembly-Referenz, in der gesucht wird. Funktioniert nur, wenn T auch tatsächlich in dieser Assembly ist.</paramref>
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public static List<Type> FindAllDerivedTypes<T>(Assembly assembly)
        {
            var derivedType = typeof(T);
            // IsAssignableFrom also matches indirect subclasses, abstract types and, for an
            // interface T, every implementing type. GetTypes throws ReflectionTypeLoadException if
            // any type in the assembly cannot be loaded.
            return assembly
                .GetTypes()
                .Where(z => z != derivedType && derivedType.IsAssignableFrom(z))
                .ToList();

        }

    }
    
}
