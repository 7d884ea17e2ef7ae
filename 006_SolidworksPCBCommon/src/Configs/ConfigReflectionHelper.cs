/*
 * Reflection utilities over the types of the assembly that holds this code. A lazily cached type
 * list serves lookups of subclasses and of types by simple name. SetupDefaultVaues gives starting
 * values to properties marked with ConfigurationAttribute. GetDefault produces default(T) for a
 * Type known only at run time by closing a generic method over it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;

namespace SolidworksPCBCommon.Configs
{
    public class ConfigReflectionHelper
    {
        /// <summary>
        /// Filled on the first GetAllClasses call and reused after that.
        /// </summary>
        private static Type[] _allClasses;

        public static Type[] GetAllClasses()
        {
            if (_allClasses != null) return _allClasses;

            _allClasses = Assembly.GetExecutingAssembly().GetTypes();
            return _allClasses;
        }

        public static object GetDefault(Type t) {
           
               // Takes the closed GetDefault<object> method, reopens it to its generic definition
               // and closes it over t. Value types give their zero value (0 for int), reference
               // types give null.
               Func<object> f = GetDefault<object>;
               return f.Method.GetGenericMethodDefinition()
                    .MakeGenericMethod(t)
                    .Invoke(null, null);
           
        }

        static T GetDefault<T>() {
            return default(T);
        }

        public static void SetupDefaultVaues(object configClass, Type configType)
        {
            // Only public properties that carry ConfigurationAttribute, inherited ones included,
            // are touched. All others keep whatever the constructor set.
            var props = configType.GetProperties().Where(p => p.GetCustomAttributes(typeof (ConfigurationAttribute), true).Length != 0);

            foreach (PropertyInfo prop in props)
            {
                if (prop.CanWrite)
                {
                    Type propType = prop.PropertyType;
                    // Primitives and strings take DefaultValue converted to the property type, so
                    // a default of "5" becomes 5 on an int property. A string with no default
                    // becomes empty rather than null. A primitive with no default keeps its
                    // current value.
                    if (propType.IsPrimitive || propType == typeof(string))
                    {
                        var attrb = prop.GetCustomAttributes(typeof(ConfigurationAttribute), true).FirstOrDefault() as ConfigurationAttribute;
                        if (attrb.DefaultValue != null)
                        {
                            prop.SetValue(configClass, Convert.ChangeType(attrb.DefaultValue, prop.PropertyType), null);
                        }
                        else if (propType == typeof(string))
                        {
                            prop.SetValue(configClass, string.Empty, null);
                        }
                    }
                    else if (propType.IsClass && propType.IsSubclassOf(typeof(BasicConfigCollection)))
                    {
                        // Collection-typed properties always get a fresh instance, so the type
                        // needs a parameterless constructor.
                        prop.SetValue(configClass, Activator.CreateInstance(propType), null);
                        //collections list is empty by default
                    }
                    else if (propType.IsClass && propType.IsSubclassOf(typeof(BasicConfigElement)))
                    {
                        var attrb = prop.GetCustomAttributes(typeof(ConfigurationAttribute), true).FirstOrDefault() as ConfigurationAttribute;
                        // Element-typed properties are created only when the attribute is not
                        // nullable. Nullable ones stay as they were, typically null.
                        if (!attrb.IsNullable)
                        {
                            var propValue = Activator.CreateInstance(propType);
                            prop.SetValue(configClass, propValue, null);
                        }
                    }
                }
            }
        }

        public static IEnumerable<Type> GetSubclasses(Type parentType)
        {
           // Matches strict subclasses only, not parentType itself, and searches only this
           // assembly's types.
           return GetAllClasses().Where(t => t.IsSubclassOf(parentType));
        }

        public static Type GetTypeByName(string typeName)
        {
            // Compares the simple, case-sensitive Name without the namespace. The first type with
            // that name wins, and null is returned when none matches.
            return GetAllClasses().FirstOrDefault(t => t.Name.Equals(typeName));
        }
    }

    
}
