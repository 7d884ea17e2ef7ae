/*
 * Base for keyed collections of config elements. Entries are held in a dictionary keyed by string.
 * When reading, the provider fills that dictionary through AddElement, using each element's
 * primary-key property, which FindCollectionPrimaryKey finds by reflection. Enumeration walks a
 * list copied from the dictionary values.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Reflection;
using System.Collections;
using SolidworksPCBCommon.Configs.Attributes;

namespace SolidworksPCBCommon.Configs.Elements
{
    public abstract class BasicConfigCollection : IEnumerable
    {
        public abstract BasicConfigElement CreateNewElement();
        private Dictionary<string, BasicConfigElement> _configElements = new Dictionary<string, BasicConfigElement>();

        protected BasicConfigCollection()
        {
            // Passes the runtime type, so the helper sees the attributed properties declared on
            // the concrete subclass.
            ConfigReflectionHelper.SetupDefaultVaues(this, GetType());
        }

        public Dictionary<string, BasicConfigElement> ConfigElements { get { return _configElements; } }

        public List<BasicConfigElement> GetElementsList()
        {
            return _configElements.Values.ToList();
        }

        public void AddElement(string key, BasicConfigElement element)
        {
            // Assigns through the indexer rather than calling Add, so a second element with the
            // same key replaces the first instead of throwing. When keys repeat in the XML, the
            // last entry wins.
            _configElements[key] = element;
        }
        public bool RemoveElement(string key)
        {
            return _configElements.Remove(key);
        }
        public BasicConfigElement GetElement(string key)
        {
            BasicConfigElement obj = null;
            // A missing key returns null rather than throwing, and the string indexer below
            // behaves the same way.
            if (!_configElements.TryGetValue(key, out obj))
            {
                return null;
            }
            return obj;
        }

        public BasicConfigElement this[string key] { get { return GetElement(key); } }

        /// <summary>
        /// Returns the first attributed property whose ConfigurationAttribute has IsPrimaryKey set,
        /// or null if there is none. The provider rejects a collection whose element type yields
        /// null.
        /// </summary>
        public static PropertyInfo FindCollectionPrimaryKey(Type collectionElementType)
        {
            PropertyInfo elementNameProperty = null;
            var elementProperties = collectionElementType.GetProperties().Where(prop => prop.GetCustomAttributes(typeof(ConfigurationAttribute), true).Length > 0);

            foreach (PropertyInfo property in elementProperties)
            {
                var configAttribute = property.GetCustomAttributes(typeof(ConfigurationAttribute), true).FirstOrDefault(attr => (attr as ConfigurationAttribute).IsPrimaryKey);
                if (configAttribute != null)
                {
                    elementNameProperty = property;
                    break;
                }
            }
            return elementNameProperty;
        }

        public IEnumerator GetEnumerator()
        {
            return GetElementsList().GetEnumerator();
        }

        public virtual void PostDeserialize() { }
    }
}
