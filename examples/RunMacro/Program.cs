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
    /// RunMacro.exe &lt;ProgId&gt; &lt;method&gt; [input.xml]. The input is a parameter list (the form toXMLString writes)
    /// or empty. Engines whose method takes documents get it through RunMacro2, in a document, with an output
    /// document that carries RETURN (TYPE "S", MESSAGE ""); the others through RunMacro. Prints the output's XML, and
    /// the input's when the engine changed it.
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
                IParameterList input = args.Length > 2 ? ParameterListXml.Read(XDocument.Load(args[2]).Root) : new CParameterListClass();
                string before = input.toXMLString();
                IXPlmUtilities utilities = new CXPlmUtilitiesClass();
                utilities.ReadXmlConfigurationFiles();
                IParameterList output;
                if (TakesDocuments(progId, method))
                {
                    IXPlmDocument inDoc = new CXPlmDocumentClass { ParameterList = input };
                    IXPlmDocument outDoc = new CXPlmDocumentClass();
                    var ret = new CStructureClass { Name = "RETURN" };
                    ret.FieldCollection.AddField("TYPE", "S");
                    ret.FieldCollection.AddField("MESSAGE", "");
                    outDoc.ParameterList.StructureCollection.Add(ret);
                    utilities.RunMacro2(progId, method, ref inDoc, ref outDoc);
                    input = inDoc.ParameterList;
                    output = outDoc.ParameterList;
                }
                else
                {
                    output = new CParameterListClass();
                    utilities.RunMacro(progId, method, ref input, ref output);
                }
                Console.WriteLine(output.toXMLString());
                if (input.toXMLString() != before)
                {
                    Console.WriteLine("<!-- input after the call -->");
                    Console.WriteLine(input.toXMLString());
                }
                return 0;
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e.GetType().Name + ": " + e.Message);
                return 1;
            }
        }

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
