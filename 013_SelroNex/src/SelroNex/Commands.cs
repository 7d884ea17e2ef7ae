/*
 * Registers three AutoCAD commands that take their input from command-line prompts and pass it on
 * to outside components. GETPROPERTIES asks for a file path and hands it to a CAutoCADCoreConnect
 * instance. The two FenraTra commands each ask for a transaction alias and a caller, then call
 * RunMacro on a SolmeTro utilities object with CalroTec parameter lists. The receiver command also
 * gathers import lines into an XML string and turns that string into the argument list. Each
 * command reports a cancelled prompt or any exception in the editor instead of letting it reach
 * AutoCAD.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
namespace SelroNex
{
    public class Commands
    {
        [CommandMethod("GETPROPERTIES")]
        public void GetProperties()
        {
            // Get the current document and its editor
            Document acDoc = Application.DocumentManager.MdiActiveDocument;
            Editor editor = acDoc.Editor;

            try
            {
                // AllowSpaces is set so that a path containing spaces is read whole instead of
                // ending at the first space.
                PromptResult promptResult = editor.GetString(new PromptStringOptions("\nPath to File: ") { AllowSpaces = true });

                // A cancelled or otherwise failed prompt ends the command before any connector is
                // created.
                if (promptResult.Status != PromptStatus.OK)
                {
                    editor.WriteMessage("No string was provided\n");
                    return;
                }

                var connector = new CAutoCADCoreConnect();
                connector.GetPropertiesToFile(promptResult.StringResult);
            }
            catch (System.Exception ex)
            {
                // The full exception text, including the stack trace, goes to the command line.
                editor.WriteMessage(ex.ToString());
            }
        }
        
        /// <summary>
        /// CommandFlags.Session makes the command run in the application context rather than a
        /// single document's context.
        /// </summary>
        [CommandMethod("FenraTraRunMacro", CommandFlags.Session)]
        public void FenraTraRunMacro()
        {
            // The utilities object is built before the try block, so a failure while constructing
            // it is not caught by the handler below.
            SolmeTro.IXPlmUtilities aUtilities = new SolmeTro.CXPlmUtilitiesClass();
  
            // Get the current document and its editor
            Document acDoc = Application.DocumentManager.MdiActiveDocument;
            Editor editor = acDoc.Editor;
            try
            {
                PromptStringOptions pStrOpts = new PromptStringOptions("\nProvide a string: ");
                // This overload does not allow spaces, so the alias ends at the first space the
                // user types.
                PromptResult pr = editor.GetString("\nProvide a string: ");
                if (pr.Status != PromptStatus.OK)
                {
                    editor.WriteMessage("No string was provided\n");
                    return;
                }
                string TransactionAliasName = pr.StringResult;
                PromptResult prr = editor.GetString("\nProvide a string: ");
                if (prr.Status != PromptStatus.OK)
                {
                    editor.WriteMessage("No string was provided\n");
                    return;
                }
                string Caller = prr.StringResult;
                // Both lists start empty and are passed by ref, so RunMacro may replace them.
                CalroTec.IParameterList args = new CalroTec.CParameterListClass();
                CalroTec.IParameterList retVals = new CalroTec.CParameterListClass();
                aUtilities.RunMacro(TransactionAliasName, Caller, ref args, ref retVals);
            }
            catch (System.Exception ex)
            {
                editor.WriteMessage(ex.ToString());
            }
        }

        [CommandMethod("FenraTraReciever", CommandFlags.Session)]
        public void FenraTraReciever()
        {
            SolmeTro.IXPlmUtilities aUtilities = new SolmeTro.CXPlmUtilitiesClass();

            // Get the current document and its editor
            Document acDoc = Application.DocumentManager.MdiActiveDocument;
            Editor editor = acDoc.Editor;
            try
            {
                // Only the import-line prompts use these options, so only import lines may contain
                // spaces.
                PromptStringOptions pStrOpts = new PromptStringOptions("\nProvide a string: ") { AllowSpaces = true };
                PromptResult pr = editor.GetString("\nProvide a string: ");
                if (pr.Status != PromptStatus.OK)
                {
                    editor.WriteMessage("No string was provided\n");
                    return;
                }
                string TransactionAliasName = pr.StringResult;
                PromptResult prr = editor.GetString("\nProvide a string: ");
                if (prr.Status != PromptStatus.OK)
                {
                    editor.WriteMessage("No string was provided\n");
                    return;
                }
                string Caller = prr.StringResult;
                PromptResult sInterfaceSelection = editor.GetString(pStrOpts);
                // The alias inside the XML is always the fixed text "FenraTraReciever", not the
                // alias the user typed; the typed alias goes only to RunMacro.
                string sXML = "<FenraTra>\n<Transaction>\n<Aliasname>" + "FenraTraReciever" + "</Aliasname>\n<Import>\n";
                // Each non-empty line is appended with a newline, and an empty entry or a cancel
                // ends the loop; for example, "A", "B", then an empty entry gives
                // "<Import>\nA\nB\n</Import>". A cancel here does not stop the command, and
                // whatever lines were collected are still sent.
                while (sInterfaceSelection.Status == PromptStatus.OK)
                {
                    string sImport = sInterfaceSelection.StringResult;
                    if (sImport.Length == 0) break;
                    sXML += sImport + "\n";
                    pStrOpts = new PromptStringOptions("\nProvide a string: ") { AllowSpaces = true };
                    sInterfaceSelection = editor.GetString(pStrOpts);
                }
                sXML += "</Import>\n</Transaction>\n</FenraTra>\n";

                CalroTec.IParameterList args;
                CalroTec.IParameterList retVals;
                if (aUtilities == null) aUtilities = new SolmeTro.CXPlmUtilitiesClass();
                // The configuration files are read on the same utilities object before the XML
                // string is turned into a parameter list.
                aUtilities.ReadXmlConfigurationFiles();
                object dummy = null;
                args = aUtilities.GetXmlParameterListFromXMLString(sXML, "FenraTraReciever", ref dummy);
                retVals = new CalroTec.CParameterListClass();

                // Echoes the alias, the caller and the parsed arguments before the macro runs.
                editor.WriteMessage("\nCommand got following parameters: {0} and {1} and {2}\n", TransactionAliasName, Caller, args.toXMLString());
                aUtilities.RunMacro(TransactionAliasName, Caller, ref args, ref retVals);
            }
            catch (System.Exception ex)
            {
                editor.WriteMessage(ex.ToString());
            }
        }
    }
}
