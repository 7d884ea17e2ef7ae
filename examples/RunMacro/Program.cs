using System;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using CalroTec;
using SolmeTro;

namespace RunMacro
{
    /// <summary>
    /// Runs one method of a script engine through the framework, as the CAD add-ins do:
    /// RunMacro.exe &lt;ProgId&gt; &lt;method&gt; [input.xml]. The input is a parameter list (the form toXMLString writes),
    /// a document (the form of ReadDocument) or empty. A document goes through RunMacro2; so does a parameter list, in a
    /// document, for engines whose method takes documents; the others through RunMacro. RunMacro2's output document
    /// carries RETURN (TYPE "S", MESSAGE ""). Prints the output (a document in its form, with its children), and the
    /// input when the engine changed it.
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: RunMacro.exe <ProgId> <method> [input.xml]");
                return 2;
            }
            try
            {
                string progId = args[0], method = args[1];
                XElement root = args.Length > 2 ? XDocument.Load(args[2]).Root : new XElement("ParameterList");
                bool isDocument = root.Name.LocalName == "Document";
                IXPlmUtilities utilities = new CXPlmUtilitiesClass();
                utilities.ReadXmlConfigurationFiles();
                if (isDocument || TakesDocuments(progId, method))
                {
                    IXPlmDocument inDoc = isDocument ? ReadDocument(root) : new CXPlmDocumentClass { ParameterList = ParameterListXml.Read(root) };
                    string before = WriteDocument(inDoc).ToString();
                    IXPlmDocument outDoc = new CXPlmDocumentClass();
                    var ret = new CStructureClass { Name = "RETURN" };
                    ret.FieldCollection.AddField("TYPE", "S");
                    ret.FieldCollection.AddField("MESSAGE", "");
                    outDoc.ParameterList.StructureCollection.Add(ret);
                    utilities.RunMacro2(progId, method, ref inDoc, ref outDoc);
                    Print(WriteDocument(outDoc).ToString(), before, WriteDocument(inDoc).ToString());
                }
                else
                {
                    IParameterList input = ParameterListXml.Read(root);
                    string before = input.toXMLString();
                    IParameterList output = new CParameterListClass();
                    utilities.RunMacro(progId, method, ref input, ref output);
                    Print(output.toXMLString(), before, input.toXMLString());
                }
                return 0;
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e.GetType().Name + ": " + e.Message);
                return 1;
            }
        }

        /// <summary>Prints the output, and the input when the engine changed it.</summary>
        private static void Print(string output, string inputBefore, string inputAfter)
        {
            Console.WriteLine(output);
            if (inputAfter == inputBefore) return;
            Console.WriteLine("<!-- input after the call -->");
            Console.WriteLine(inputAfter);
        }

        /// <summary>
        /// The plain XML form of a document: &lt;Document&gt; holding its parameter list (ParameterListXml's form) and its
        /// child documents as &lt;Document&gt; elements, nested to any depth. A document without children has none.
        /// </summary>
        public static IXPlmDocument ReadDocument(XElement e)
        {
            IXPlmDocument doc = new CXPlmDocumentClass { ParameterList = ParameterListXml.Read(e) };
            foreach (XElement child in e.Elements("Document"))
            {
                if (doc.Children == null) doc.Children = new CXPlmDocumentCollectionClass();
                doc.Children.Add(ReadDocument(child));
            }
            return doc;
        }

        public static XElement WriteDocument(IXPlmDocument doc) =>
            new XElement("Document", ParameterListXml.ToElement(doc.ParameterList ?? new CParameterListClass()),
                doc.Children?.Cast<IXPlmDocument>().Select(WriteDocument));

        /// <summary>Whether the engine's CMainModule method of that name takes documents.</summary>
        private static bool TakesDocuments(string progId, string method)
        {
            Type engine = ComRegistry.GetTypeFromProgID(progId);
            Type main = engine?.Assembly.GetTypes().FirstOrDefault(t => t.Name == "CMainModule" && t.Namespace == engine.Namespace)
                ?? engine?.Assembly.GetTypes().FirstOrDefault(t => t.Name == "CMainModule");
            ParameterInfo first = main?.GetMethods().FirstOrDefault(m => string.Equals(m.Name, method, StringComparison.OrdinalIgnoreCase))?.GetParameters().FirstOrDefault();
            Type p = first?.ParameterType;
            if (p != null && p.IsByRef) p = p.GetElementType();
            return p != null && typeof(IXPlmDocument).IsAssignableFrom(p);
        }
    }
}
