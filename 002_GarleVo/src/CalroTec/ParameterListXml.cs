/*
 * Converts parameter lists and single fields to and from one XML form. The write side builds
 * XElements from the model, and Read with ReadField parses them back into new CalroTec classes. A
 * Type attribute written for bool, int, long, double and short values lets ReadField restore a
 * typed value, while other values come back as strings. A field's Attributes travel as plain XML
 * attributes beside Name and Type.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace CalroTec
{
    /// <summary>
    /// The one XML form of a parameter list:
    /// &lt;ParameterList&gt;&lt;Field Name="n" Type="Boolean" a="attribute"&gt;value&lt;/Field&gt;
    /// &lt;Structure Name="s"&gt;fields&lt;/Structure&gt; &lt;Table Name="t"&gt;&lt;Row&gt;fields&lt;/Row&gt;&lt;/Table&gt;&lt;/ParameterList&gt;.
    /// A field's other XML attributes are its Attributes; Type is written for values that are not strings.
    /// </summary>
    public static class ParameterListXml
    {
        /// <summary>
        /// XElement.ToString gives the indented text of the element.
        /// </summary>
        public static string Write(IParameterList list) => ToElement(list).ToString();

        public static string Write(IField field) => ToElement(field).ToString();

        public static XElement ToElement(IParameterList list)
        {
            var root = new XElement("ParameterList");
            if (list.FieldCollection != null)
                foreach (IField f in list.FieldCollection) root.Add(ToElement(f));
            // A structure with a null field collection becomes an empty Structure element, because
            // XElement ignores null content.
            if (list.StructureCollection != null)
                foreach (IStructure s in list.StructureCollection)
                    root.Add(new XElement("Structure", new XAttribute("Name", s.Name ?? ""),
                        s.FieldCollection?.Cast<IField>().Select(ToElement)));
            if (list.TableCollection != null)
                foreach (ITable t in list.TableCollection)
                    root.Add(new XElement("Table", new XAttribute("Name", t.Name ?? ""),
                        t.FieldCollectionTable?.Cast<IFieldCollection>().Select(row => new XElement("Row", row.Cast<IField>().Select(ToElement)))));
            return root;
        }

        public static XElement ToElement(IField field)
        {
            // A null name is written as an empty Name attribute.
            var e = new XElement("Field", new XAttribute("Name", field.Name ?? ""));
            object v = field.Value;
            // Only these five types get a Type. For example 3 gives "Int32", 2.5 gives "Double",
            // and a short gives "Int16", which ReadField turns back into an int. Float, decimal or
            // date values get no Type and read back as strings.
            if (v != null && !(v is string) && (v is bool || v is int || v is long || v is double || v is short))
                e.Add(new XAttribute("Type", v.GetType().Name));
            if (field.Attributes != null)
                foreach (IField a in field.Attributes) e.Add(new XAttribute(a.Name, a.StringValue));
            // The text comes from StringValue, so it is in the invariant culture and a bool is
            // written "True".
            e.Value = field.StringValue;
            return e;
        }

        /// <summary>Reads a ParameterList element, or any element holding Field, Structure and Table elements.</summary>
        public static IParameterList Read(XElement root)
        {
            var list = new CParameterListClass();
            // The root is taken when it is ParameterList itself; otherwise its ParameterList child
            // is used, and without one the root's own children are read.
            XElement inner = root.Name.LocalName == "ParameterList" ? root : root.Element("ParameterList") ?? root;
            foreach (XElement e in inner.Elements())
            {
                // Elements with any other name are skipped without error.
                switch (e.Name.LocalName)
                {
                    case "Field":
                        list.FieldCollection.Add(ReadField(e));
                        break;
                    case "Structure":
                        // A missing Name attribute leaves the structure's name null.
                        var s = new CStructureClass { Name = (string)e.Attribute("Name") };
                        foreach (XElement f in e.Elements("Field")) s.FieldCollection.Add(ReadField(f));
                        list.StructureCollection.Add(s);
                        break;
                    case "Table":
                        var t = new CTableClass { Name = (string)e.Attribute("Name") };
                        foreach (XElement row in e.Elements("Row"))
                        {
                            var fields = new CFieldCollectionClass();
                            foreach (XElement f in row.Elements("Field")) fields.Add(ReadField(f));
                            t.FieldCollectionTable.Add(fields);
                        }
                        list.TableCollection.Add(t);
                        break;
                }
            }
            return list;
        }

        public static IField ReadField(XElement e)
        {
            var field = new CFieldClass { Name = (string)e.Attribute("Name") };
            // e.Value joins all text inside the element, including the text of any nested
            // elements.
            string text = e.Value;
            switch ((string)e.Attribute("Type"))
            {
                // bool.Parse accepts "True" or "true" in any case; malformed text under any typed
                // case throws a FormatException.
                case "Boolean": field.Value = bool.Parse(text); break;
                case "Int32": case "Int16": field.Value = int.Parse(text, CultureInfo.InvariantCulture); break;
                case "Int64": field.Value = long.Parse(text, CultureInfo.InvariantCulture); break;
                case "Double": field.Value = double.Parse(text, CultureInfo.InvariantCulture); break;
                default: field.Value = text; break;
            }
            // Every attribute other than Name and Type becomes a string field in Attributes, keyed
            // by its local name. With none, Attributes stays null, so a field written without
            // attributes reads back with null Attributes.
            var attributes = e.Attributes().Where(a => a.Name.LocalName != "Name" && a.Name.LocalName != "Type").ToList();
            if (attributes.Count > 0)
            {
                field.Attributes = new CFieldCollectionClass();
                foreach (XAttribute a in attributes) field.Attributes.AddField(a.Name.LocalName, a.Value);
            }
            return field;
        }
    }
}
