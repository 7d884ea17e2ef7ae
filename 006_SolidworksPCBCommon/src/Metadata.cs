/*
 * Stores string values at two levels, metaset then property, and persists them as XML. The root
 * element holds one element per metaset and one child element per property. SetValue creates
 * metasets on demand, GetValue answers null for anything missing, and Load replaces the whole
 * container with what a file holds.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;


namespace SolidworksPCBCommon
{
    public class Metadata
    {
        /// <summary>
        /// Format pattern with one placeholder; an id of 42 gives "file_42".
        /// </summary>
        public const string FileMetadataIdPattern = "file_{0}";
        public Dictionary<string, Dictionary<string, string>> container;

        public Metadata()
        {
            container = new Dictionary<string, Dictionary<string, string>>();
        }

        public void Clear()
        {
            container.Clear();
        }
        
        public string GetValue(string metaset, string property)
        {
            try 
            {
                if (container.ContainsKey(metaset))
                {
                    Dictionary<string, string> dict = container[metaset];
                    if (dict.ContainsKey(property))
                        return dict[property];
                    else
                        return null; 
                }
                else
                   return null;
            }
            catch (KeyNotFoundException e)
            {
                throw new InvalidOperationException($"Metadata: requested metaset/property does not exist {metaset}/{property}", e);
            }
        }

        public void SetValue(string metaset, string property, string value)
        {
            if(!container.ContainsKey(metaset))
            {
                container.Add(metaset, new Dictionary<string, string>());
            }

            // Uses indexer assignment, so setting an existing property overwrites it instead of
            // throwing.
            container[metaset][property] = value;
        }

        public void Save(string fullName)
        {
            // Keys become element names, so a key that is not a valid XML name, such as one
            // containing a space, makes XElement throw. A null value is written as an empty
            // element and reads back as "".
            XElement mdXml = new XElement("root", container.Select(kv =>
                                      new XElement(kv.Key, kv.Value.Select(kv1 => new XElement(kv1.Key, kv1.Value)))));
            mdXml.Save(fullName);
        }

        public void Load(string fullName)
        {
            var loadedContainer = XElement.Load(fullName);
            // The container is replaced only after the file has parsed. A duplicate element name
            // still makes Add throw and leaves a partly filled container.
            container = new Dictionary<string, Dictionary<string, string>>();
            foreach (var metasetElement in loadedContainer.Elements())
            {
                Dictionary<string, string> dict = new Dictionary<string, string>();
                foreach (var propertyElement in metasetElement.Elements())
                {
                    dict.Add(propertyElement.Name.LocalName, propertyElement.Value);
                }
                container.Add(metasetElement.Name.LocalName, dict);
            }
        }
    }
}
