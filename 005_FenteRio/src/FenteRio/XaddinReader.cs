/*
 * Reads an add-in XML file whose root element is FenteRio and turns its button and ribbon
 * definitions into nested dictionaries of element attributes. Sections are found by position under
 * the root: the second child holds button definitions per language, the third holds ribbon
 * definitions per language. Because nodes are taken by position, a comment or other node placed
 * before these sections shifts them and the wrong section is read. Both methods match the language
 * section by element name ignoring case and key entries by an attribute, so a duplicate key throws
 * from Dictionary.Add.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace FenteRio
{
    class XaddinReader
    {
        /// <summary>
        /// Reads the root "FenteRio" node; enginename gets its whole InnerText, which is all
        /// descendant text joined together, not just one child. The second child of the root holds
        /// the language sections, matched ignoring case. Each element in the matching section
        /// becomes an entry keyed by its internalName attribute.
        /// </summary>
        public Dictionary<string, Dictionary<string, string>> XmlButtonReaderAddin(string filename, string language,
            ref string enginename)
        {
            XmlReader reader;
            XmlDocument doc = new XmlDocument();
            Dictionary<string, Dictionary<string, string>> buttonData = new Dictionary<string, Dictionary<string, string>>();
            // XmlResolver is null, so external DTDs and entities referenced by the file are not
            // fetched.
            reader = new XmlTextReader(filename) { XmlResolver = null };
            doc.Load(reader);
            XmlNode node;
            // SelectSingleNode on the document matches only a root element named FenteRio;
            // otherwise node is null and the next line throws.
            node = doc.SelectSingleNode("FenteRio");
            string sNode = node.InnerText;
            enginename = sNode;
            string pos = "";
            try
            {
                foreach (XmlNode childnode in node.FirstChild.NextSibling.ChildNodes)
                {
                    if (childnode.Name.ToLower() == language.ToLower())
                    {
                        foreach (XmlNode ButtonNode in childnode.ChildNodes)
                        {
                            // Text and comment nodes have no attribute collection and are skipped;
                            // an element without an internalName attribute makes the lookup below
                            // return null and throw, which the catch wraps.
                            if (ButtonNode.Attributes != null)
                            {
                                Dictionary<string, string> childDict = new Dictionary<string, string>();
                                foreach (XmlNode att in ButtonNode.Attributes)
                                {
                                    childDict.Add(att.Name, att.Value);
                                }
                                pos = ButtonNode.Attributes.ToString();
                                // A second element with the same internalName in the section
                                // throws ArgumentException, also wrapped below.
                                buttonData.Add(ButtonNode.Attributes["internalName"].Value, childDict);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The original exception is kept as the inner exception, so its type and stack
                // survive the rethrow.
                throw new Exception("pos: " + pos, ex);
            }
            reader.Close();
            return buttonData;
        }
        /// <summary>
        /// Maps each RibbonTab displayName to a map from RibbonPanel displayName to a list of row
        /// dictionaries, one per RibbonRowPanel, taken from the Ribbon elements in the matching
        /// language sections.
        /// </summary>
        public Dictionary<string, Dictionary<string, List<Dictionary<string, object>>>> XmlRibbonReaderAddin(
            string filename, string language, string environment)
        {
            XmlDocument doc = new XmlDocument();
            XmlReader reader;
            Dictionary<string, Dictionary<string, List<Dictionary<string, object>>>> data = 
                new Dictionary<string, Dictionary<string, List<Dictionary<string, object>>>>();
            reader = new XmlTextReader(filename) { XmlResolver = null };
            doc.Load(reader);
            XmlNode node;
            node = doc.SelectSingleNode("FenteRio");
            // Third child of the root; unlike the button reader there is no try block, so lookup
            // or duplicate-key failures propagate as the raw exception.
            foreach (XmlNode childnode in node.FirstChild.NextSibling.NextSibling.ChildNodes)
            {
                if(childnode.Name.ToLower() == language.ToLower())
                {
                    foreach(XmlNode ribbon in childnode.ChildNodes)
                    {
                        // Only Ribbon elements whose environment attribute equals the argument
                        // exactly, case included, are read; a Ribbon without that attribute throws
                        // because the indexer returns null.
                        if(ribbon.Name == "Ribbon" && ribbon.Attributes != null && ribbon.Attributes["environment"].Value 
                            == environment)
                        {
                            // Enumerating an XmlNode walks its child nodes; children with other
                            // names, comments included, fail the name checks and are ignored.
                            foreach(XmlNode ribbonChild in ribbon)
                            {
                                if(ribbonChild.Name=="RibbonTab")
                                {
                                    Dictionary<string, List<Dictionary<string, object>>> ribbonTabDict = 
                                        new Dictionary<string, List<Dictionary<string, object>>>();
                                    foreach (XmlNode ribbonTabChildNode in ribbonChild)
                                    {
                                        if (ribbonTabChildNode.Name=="RibbonPanel")
                                        {
                                            // Row panels have no key of their own, so they are
                                            // kept in a list in document order.
                                            List<Dictionary<string, object>> list1 = new List<Dictionary<string, object>>();
                                            foreach (XmlNode ribbonPanelChildNode in ribbonTabChildNode)
                                            { 
                                                if(ribbonPanelChildNode.Name=="RibbonRowPanel")
                                                {
                                                    // Values are object because they hold two shapes: a
                                                    // command's attribute dictionary under its
                                                    // internalName, or a split button's nested
                                                    // dictionary under a prefixed key.
                                                    Dictionary<string, object> dict1 = new Dictionary<string, object>();
                                                    foreach(XmlNode ribbonRowPanelNode in ribbonPanelChildNode)
                                                    {
                                                        if(ribbonRowPanelNode.Name=="RibbonCommand")
                                                        {
                                                            if(ribbonRowPanelNode.Attributes != null)
                                                            {
                                                                Dictionary<string, string> dict2 = new Dictionary<string, string>();
                                                                foreach(XmlNode att in ribbonRowPanelNode.Attributes)
                                                                {
                                                                    dict2.Add(att.Name, att.Value);
                                                                }
                                                                dict1.Add(ribbonRowPanelNode.Attributes["internalName"].Value,
                                                                    dict2);
                                                            }
                                                        }
                                                        else if (ribbonRowPanelNode.Name == "RibbonSplitButton")
                                                        {
                                                            // The split button's own attributes and those of
                                                            // each child RibbonCommand share one dictionary
                                                            // keyed by internalName; a split button Save with
                                                            // children SaveA and SaveB gives keys Save, SaveA
                                                            // and SaveB, so a child reusing the parent's name
                                                            // throws.
                                                            Dictionary<string, Dictionary<string, string>> dict2 = 
                                                                new Dictionary<string, Dictionary<string, string>>();
                                                            if(ribbonRowPanelNode.Attributes!=null)
                                                            {
                                                                Dictionary<string, string> dict3 =
                                                                    new Dictionary<string, string>();
                                                                foreach(XmlNode att in ribbonRowPanelNode.Attributes)
                                                                {
                                                                    dict3.Add(att.Name, att.Value);
                                                                }
                                                                dict2.Add(ribbonRowPanelNode.Attributes["internalName"].Value,
                                                                    dict3);
                                                            }
                                                            foreach(XmlNode child in ribbonRowPanelNode)
                                                            {
                                                                if(child.Name == "RibbonCommand" && child.Attributes!=null)
                                                                {
                                                                    Dictionary<string, string> dict4 = 
                                                                        new Dictionary<string, string>();
                                                                    foreach(XmlNode att in child.Attributes)
                                                                    {
                                                                        dict4.Add(att.Name, att.Value);
                                                                    }
                                                                    dict2.Add(child.Attributes["internalName"].Value, dict4);
                                                                }
                                                            }
                                                            // The RibbonSplitButtonChildren prefix, as in
                                                            // RibbonSplitButtonChildrenSave, keeps the split
                                                            // entry apart from a plain command with the same
                                                            // internalName in the same row and marks which value
                                                            // shape it holds.
                                                            dict1.Add("RibbonSplitButtonChildren" + 
                                                                ribbonRowPanelNode.Attributes["internalName"].Value, 
                                                                dict2);
                                                        }
                                                    }
                                                    // A row panel with no commands still adds an empty
                                                    // dictionary, so list positions follow the
                                                    // RibbonRowPanel order.
                                                    list1.Add(dict1);
                                                }
                                            }
                                            // Panels within one tab are keyed by displayName, so
                                            // two panels with the same name in a tab throw.
                                            ribbonTabDict.Add(ribbonTabChildNode.Attributes["displayName"].Value, list1);
                                        }
                                    }
                                    // Tabs from every matching Ribbon and language section share
                                    // this one dictionary, so a repeated tab displayName anywhere
                                    // among them throws.
                                    data.Add(ribbonChild.Attributes["displayName"].Value, ribbonTabDict);
                                }
                            }
                        }
                    }
                }
            }
            reader.Close();
            return data;
        }
    }
}
