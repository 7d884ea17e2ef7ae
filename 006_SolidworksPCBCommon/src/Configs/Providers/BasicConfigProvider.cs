using System;
using System.Linq;
using System.Text;
using SolidworksPCBCommon.Configs.Elements;
using System.Xml.Linq;
using System.Reflection;
using SolidworksPCBCommon.Configs.Attributes;
using System.IO;
using System.Globalization;
using SolidworksPCBCommon.Rules;

namespace SolidworksPCBCommon.Configs.Providers
{
    /// <summary>
    /// Maps section classes to XML through reflection. Subclasses only supply raw string storage.
    /// </summary>
    public abstract class BasicConfigProvider
    {

        /// <summary>
        /// Method loads configuration as string from external source, like dictionary or file
        /// </summary>
        /// <param name="sourceName">Name of the key in dictionary or, name of file in file system</param>
        /// <returns>String content of the configuration source</returns>
        public abstract string LoadConfigAsString(string sourceName);

        /// <summary>
        /// Saves configuration section, that is represented as string to external source. Like dictionary or file
        /// </summary>
        /// <param name="sourceName">Key in dictionary or, name of file in file system</param>
        /// <param name="sectonString">string of configuration section written in the same format</param>
        public abstract void SaveConfig(string sourceName, string sectonString);

        public object ConfigStorage { get; set; }

        public BasicConfigProvider(object configStorage)
        {
            // A null storage becomes "" so that subclasses can call ConfigStorage.ToString()
            // without a null check.
            ConfigStorage = configStorage != null ? configStorage : string.Empty;
        }

        /// <summary>
        /// Method loads specific configuration section from external source, like dictionary or file
        /// </summary>
        /// <param name="sourceName">Name of the key in dictionary or, name of file in file system</param>
        /// <param name="sectionName">name of the config section to load</param>
        /// <returns>Instance of BasicConfigSection, with populated properties Optional. Returns null if requested section is not found</returns>
        public BasicConfigSection LoadConfigSection(string sourceName, string sectionName)
        {
            // A missing source gives null. A source that exists but lacks the section throws
            // ArgumentException from DeserializeSectionFromString.
            var sourceString = LoadConfigAsString(sourceName);
            if (!string.IsNullOrWhiteSpace(sourceString))
            {
                BasicConfigSection res = DeserializeSectionFromString(sourceString, sectionName);
                return res;
            }
            return null;
        }

        /// <summary>
        /// Serializes configuration section to string, that represents XML
        /// </summary>
        /// <param name="section">instance of Config section</param>
        /// <returns>String representation of a config section</returns>
        public string SerializeSectionToString(BasicConfigSection section)
        {
            var configString = new StringBuilder();

            string sectionName = section.GetSectionName();
            if (string.IsNullOrWhiteSpace(sectionName))
            {
                throw new ArgumentException(string.Format("Section class {0}  does not have section attribute or section name is empty. Please verify configuration", section.GetType().Name));
            }
            // The section name becomes the root element, and all attributed properties are written
            // beneath it.
            XElement section_node = new XElement(sectionName);
            // Runs before properties are read, so values it sets (such as ConfigVersion) end up in
            // the output.
            section.PreSerialize();
            SaveClassProperties(section, section_node);

            configString.Append(section_node.ToString());
            return configString.ToString();
        }

        /// <summary>
        /// Creates instance of configuration section from string representation
        /// </summary>
        /// <param name="sourceString">String representation of config section</param>
        /// <param name="sectionName">Name of config section</param>
        /// <returns>instance of BasicConfigSection, with parameters, parsed from string</returns>
        public BasicConfigSection DeserializeSectionFromString(string sourceString, string sectionName)
        {
            // find the class
            Type sectionClass = FindConfigSectionClassByName(sectionName);

            // now we are ready to create proper class

            // Create XML document
            XElement root_node = XElement.Load(new MemoryStream(Encoding.UTF8.GetBytes(sourceString)));

            // The section may be the document root or a direct child of it. The section name match
            // is case-sensitive, unlike the property matches, which ignore case.
            XElement section_node = root_node.Name.LocalName.Equals(sectionName) ? root_node :
                                        root_node.Elements().FirstOrDefault(section => section.Name.LocalName.Equals(sectionName));

            if (section_node == null)
            {
                throw new ArgumentException(string.Format("Section {0} is not found in the configuration", sectionName));
            }
            // PostDeserialize already ran inside ReadAndSetClassProperties, so for a section it
            // runs twice.
            BasicConfigSection section = ReadAndSetClassProperties(sectionClass, section_node) as BasicConfigSection;
            section?.PostDeserialize();
            return section;
        }


        /// <summary>
        /// Walks only properties carrying ConfigurationAttribute. Primitives and strings become XML
        /// attributes, BasicConfigElement subclasses become child elements, and collections become
        /// a wrapper element holding one child per entry. Properties of any other type are silently
        /// skipped.
        /// </summary>
        private void SaveClassProperties(object classInstance, XElement root)
        {
            var properties = classInstance.GetType().GetProperties().Where(p => p.GetCustomAttributes(typeof(ConfigurationAttribute), true).Length > 0);
            foreach (PropertyInfo property in properties)
            {
                if (property.CanRead)
                {
                    Type propertyType = property.PropertyType;
                    object propertyValue = property.GetValue(classInstance, null);

                    string propertyNameInConfig = (property.GetCustomAttributes(typeof(ConfigurationAttribute), true).FirstOrDefault() as ConfigurationAttribute).Name;
                    if (propertyType.IsPrimitive || propertyType == typeof(string))
                    {
                        // Null strings are omitted rather than written as empty attributes, so on
                        // reload the property keeps its constructor default.
                        if (propertyValue != null)
                        {
                            root.Add(new XAttribute(propertyNameInConfig, propertyValue));
                        }
                    }
                    else if (propertyType.IsClass && propertyType.IsSubclassOf(typeof(BasicConfigElement)))
                    {
                        if (propertyValue != null)
                        {
                            XElement childNode = new XElement(propertyNameInConfig);
                            root.Add(childNode);
                            SaveClassProperties(propertyValue, childNode);
                        }
                    }
                    else if (propertyType.IsClass && propertyType.IsSubclassOf(typeof(BasicConfigCollection)))
                    {
                        // A collection type without a ConfigCollection attribute is silently not
                        // written.
                        var configCollectionAttribute = propertyType.GetCustomAttributes(typeof(ConfigCollection), true).FirstOrDefault();
                        if (configCollectionAttribute != null)
                        {
                            var collectionEntryTypeName = (configCollectionAttribute as ConfigCollection).ElementsTypeName;
                            var collectionEntryName = (configCollectionAttribute as ConfigCollection).ElementsTagName;

                            // check if type of config element of the collection element exists in current implementation.
                            // if not, attributes like naming and default values cannot be resolved, so the collection is rejected
                            if (ConfigReflectionHelper.GetTypeByName(collectionEntryTypeName) == null)
                            {
                                throw new ArgumentException(string.Format("Collection element type {0} is not defined in the code. Please verify configuration", collectionEntryTypeName));
                            }

                            var collectionInstance = property.GetValue(classInstance, null) as BasicConfigCollection;
                            // do not write empty collections to configuration
                            if (collectionInstance != null && collectionInstance.GetElementsList().Count > 0)
                            {
                                XElement collectionNode = new XElement(propertyNameInConfig);
                                root.Add(collectionNode);
                                // Attributed properties of the collection object itself are
                                // written on the wrapper element, before its entries.
                                SaveClassProperties(collectionInstance, collectionNode);

                                // Entries come out in dictionary enumeration order, not in the
                                // order they were read.
                                foreach (BasicConfigElement element in collectionInstance)
                                {
                                    XElement elementNode = new XElement(collectionEntryName);
                                    collectionNode.Add(elementNode);
                                    SaveClassProperties(element, elementNode);
                                }
                            }
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Saves configuration section to external source.
        /// </summary>
        /// <param name="sourceName">Key in dictionary or name of file in file system</param>
        /// <param name="section">Instance of class, containing configuration information</param>
        public void SaveConfigSection(string sourceName, BasicConfigSection section)
        {
            SaveConfig(sourceName, SerializeSectionToString(section));
        }

        /// <summary>
        /// Tries to maps XML structure with sections and nodes with predefined class structure, with section and config elements. Collections are supported.
        /// </summary>
        /// <param name="classType">Class, to be mapped to. It should directly map hierarchy that will be found in XML</param>
        /// <param name="root">XML Node of XML document to mapt to</param>
        /// <returns>instance of classType, parsed from root node of XML document</returns>
        private object ReadAndSetClassProperties(Type classType, XElement root)
        {
            // The type needs a public parameterless constructor. That constructor applies
            // defaults, so any value absent from the XML keeps its default.
            object resultClass = Activator.CreateInstance(classType);

            var properties = classType.GetProperties().Where(p => p.GetCustomAttributes(typeof(ConfigurationAttribute), true).Length > 0);

            // iterate over predefined properties of pre-defined class matching 
            // these properties to XML denotation
            foreach (PropertyInfo property in properties)
            {
                // Read-only properties are skipped even when they carry the attribute.
                if (property.CanWrite)
                {
                    Type propertyType = property.PropertyType;

                    ConfigurationAttribute configAttribute = (property.GetCustomAttributes(typeof(ConfigurationAttribute), true).FirstOrDefault()) as ConfigurationAttribute;
                    string propertyNameInConfig = configAttribute.Name;

                    // Case, when we are dealing with atomic value
                    if (propertyType.IsPrimitive || propertyType == typeof(string))
                    {
                        // try to find coresponding value
                        XAttribute foundAttribute = root.Attributes().FirstOrDefault(attr => attr.Name.LocalName.Equals(propertyNameInConfig, StringComparison.OrdinalIgnoreCase));
                        if (foundAttribute != null)
                        {
                            // An attribute present with an unconvertible value (e.g. Write="yes"
                            // for a bool) throws from Convert.ChangeType.
                            SetPropertyValue(property, resultClass, foundAttribute.Value);
                        }
                    }// Emd of case when we are dealing with atomic value

                    // Case, when we are dealing with XML element
                    else if (propertyType.IsClass && propertyType.IsSubclassOf(typeof(BasicConfigElement)))
                    {
                        // try to find coresponding XML element
                        var childTag = root.Elements().FirstOrDefault(tag => tag.Name.LocalName.Equals(propertyNameInConfig, StringComparison.OrdinalIgnoreCase));
                        // if element is found, then parse it
                        if (childTag != null)
                        {
                            // create element
                            var propertyInstance = ReadAndSetClassProperties(propertyType, childTag);
                            // set the property
                            property.SetValue(resultClass, propertyInstance, null);

                        }
                    }// End of case when we are dealing with XML element

                    // Case, when we are dealing with XML collection
                    else if (propertyType.IsClass && propertyType.IsSubclassOf(typeof(BasicConfigCollection)))
                    {
                        var configCollectionAttribute = propertyType.GetCustomAttributes(typeof(ConfigCollection), true).FirstOrDefault();
                        if (configCollectionAttribute != null)
                        {
                            var collectionEntryTypeName = (configCollectionAttribute as ConfigCollection).ElementsTypeName;
                            string collectionElementTagName = (configCollectionAttribute as ConfigCollection).ElementsTagName;

                            // check if type of config element of the collection element exists in current implementation.
                            // if not, attributes like naming and default values cannot be resolved, so the collection is rejected
                            Type collectionElementClass = ConfigReflectionHelper.GetTypeByName(collectionEntryTypeName);
                            if (collectionElementClass == null)
                            {
                                throw new ArgumentException(string.Format("Collection element type {0} is not defined in the code. Please verify configuration", collectionEntryTypeName));
                            }

                            // The key is required even when the XML has no entries for this
                            // collection, so a keyless element type always throws here.
                            var elementKeyProperty = BasicConfigCollection.FindCollectionPrimaryKey(collectionElementClass);
                            if (elementKeyProperty == null)
                            {
                                throw new ArgumentException(string.Format("Primary key for collection element {0} is not set. Verify the configuration", collectionElementTagName));
                            }

                            // Trying to find collection in XML structure based on collection name from configuration
                            var collectionXMLTag = root.Elements().FirstOrDefault(tag => tag.Name.LocalName.Equals(propertyNameInConfig, StringComparison.OrdinalIgnoreCase));
                            if (collectionXMLTag != null)
                            {
                                // The wrapper's own attributes are read first, and that new
                                // instance replaces whatever the constructor had set.
                                var propertyInstance = ReadAndSetClassProperties(propertyType, collectionXMLTag);
                                property.SetValue(resultClass, propertyInstance, null);

                                // search for a block of xml elements with tag name specified in configuration
                                var elementsTags = root.Elements().FirstOrDefault(elem => elem.Name.LocalName.Equals(propertyNameInConfig, StringComparison.OrdinalIgnoreCase));
                                if (elementsTags != null)
                                {
                                    foreach (XElement elementTag in elementsTags.Elements().Where(tag => tag.Name.LocalName.Equals(collectionElementTagName, StringComparison.OrdinalIgnoreCase)))
                                    {
                                        var collectionElement = ReadAndSetClassProperties(collectionElementClass, elementTag) as BasicConfigElement;
                                        // The entry's primary key must be present after defaults
                                        // are applied; a null key throws when ToString is called.
                                        object collectionElementKey = collectionElement.GetType().GetProperty(elementKeyProperty.Name).GetValue(collectionElement, null);
                                        ((BasicConfigCollection)propertyInstance).AddElement(collectionElementKey.ToString(), collectionElement);
                                    }
                                }

                            }
                        }
                    }// End of case when we are dealing with XML collection
                }
            }
            ((dynamic)resultClass).PostDeserialize();
            return resultClass;
        }

        protected void SetPropertyValue(PropertyInfo property, object objectInstance, string value)
        {
            // Uses the invariant culture for conversion, so number formats in the file do not depend
            // on the machine locale.
            property.SetValue(objectInstance, Convert.ChangeType(value, property.PropertyType, CultureInfo.InvariantCulture), null);
        }

        /// <summary>
        /// Takes the first BasicConfigSection subclass whose attribute name matches exactly,
        /// case-sensitive. If two classes share a name, the pick depends on the order GetSubclasses
        /// returns.
        /// </summary>
        protected Type FindConfigSectionClassByName(string sectionName)
        {
            var subclasses = ConfigReflectionHelper.GetSubclasses(typeof(BasicConfigSection));
            Type sectionClass = null;
            // find the right class
            foreach (Type subclass in subclasses)
            {
                var configAttribute = subclass.GetCustomAttributes(typeof(ConfigurationSectionAttribute), true).FirstOrDefault() as ConfigurationSectionAttribute;
                if (configAttribute != null && configAttribute.SectionName.Equals(sectionName))
                {
                    sectionClass = subclass;
                    break;
                }
            }
            if (sectionClass == null)
            {
                throw new ArgumentException(string.Format("Cannot read config section with name {0}. Verify attribute ConfigurationSectionAttribute is set and section subclasses BasicConfigSection", sectionName));
            }
            return sectionClass;
        }

    }

}
