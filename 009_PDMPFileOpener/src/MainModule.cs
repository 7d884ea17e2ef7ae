/*
 * Splits the command-line file names into Creo Parametric files and all others, and hands each
 * group to its own handler. Each handler reads its settings from one structure of the defData
 * parameter list. The SolidDesigner handler starts a connector through late-bound COM and runs a
 * script-engine macro with the file list. The Creo handler may launch a startup script, waits for
 * a connection file to appear, and then passes the file list to a global service. Both handlers
 * fill blank settings with defaults, return early when their structure is missing or empty, and
 * send exceptions to MUtilities.errorhandler between logStart and logEnd.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using CalroTec;
using XPlmComLog;
using XPlmComService;

namespace PDMPFileOpener
{
    [StandardModule]
    internal sealed class MainModule
    {
        /// <summary>
        /// Opens the files named on the command line: Creo Parametric files (.prt, .asm, .drw, also with a version
        /// number such as .prt.3) through _HandleCreo, all others through _HandleSolidDesigner, with the parameter
        /// list defData of PDMPFileOpenerTransaction.xml (structures SOLIDDESIGNER and CREOPARAMETRIC).
        /// </summary>
        public static void Main(string[] args)
        {
            // Logging is set up first so that the handlers' logStart, logEnd and errorhandler
            // calls can write. The files are processed whether or not a log was created.
            MUtilities.initXPlmComLog();
            // If this yields null, both handlers return at their first check without doing
            // anything.
            CParameterList defData = (CParameterList)MGlobal.iUtilities.GetXmlParameterList("PDMPFileOpenerTransaction.xml", "defData", null);
            // The pattern is anchored at the end of the name, so a.prt and B.ASM.12 count as Creo
            // files, while a.prt.bak and a.prt3 do not.
            string[] creo = args.Where(f => Regex.IsMatch(f, @"\.(prt|asm|drw)(\.\d+)?$", RegexOptions.IgnoreCase)).ToArray();
            // Except returns distinct elements, so a name given twice reaches the SolidDesigner
            // handler once, whereas the Creo array keeps duplicates.
            string[] solidDesigner = args.Except(creo).ToArray();
            // SolidDesigner files are handled before Creo files. Each handler catches its own
            // exceptions, so a failure in the first does not stop the second.
            if (solidDesigner.Length > 0) _HandleSolidDesigner(solidDesigner, ref defData);
            if (creo.Length > 0) _HandleCreo(creo, ref defData);
        }

        /// <summary>
        /// Reads the SOLIDDESIGNER settings, starts the connector, builds one input list and runs a
        /// single macro for all files. An early return inside the try still reaches logEnd in
        /// finally. The defaults are TelviDex.CScriptEngine for the engine, loadFromPDMP for the
        /// method and exProcToInProc for ExProcToInProcMethod.
        /// </summary>
        private static void _HandleSolidDesigner(string[] selectedFiles, ref CParameterList defData)
        {
            try
            {
                MUtilities.logStart();
                IParameterList iParameterList = new CParameterListClass();
                IField iField = new CFieldClass();
                ITable iTable = new CTableClass();
                IParameterList outputParameterList = new CParameterListClass();
                string scriptEngine = string.Empty;
                string methodName = string.Empty;
                bool exProcToInProc = false;
                string exProcToInProcMethod = string.Empty;
                checked
                {
                    // Each level on the way to the SOLIDDESIGNER fields is checked in turn. A
                    // missing structure or an empty field collection therefore ends the method
                    // before the connector is created.
                    if (defData == null)
                    {
                        return;
                    }

                    if (defData.StructureCollection == null)
                    {
                        return;
                    }

                    if (defData.StructureCollection.getItemByName("SOLIDDESIGNER") == null)
                    {
                        return;
                    }

                    if (defData.StructureCollection.getItemByName("SOLIDDESIGNER").FieldCollection == null)
                    {
                        return;
                    }

                    if (defData.StructureCollection.getItemByName("SOLIDDESIGNER").FieldCollection.Count == 0)
                    {
                        return;
                    }

                    // A blank or whitespace-only value falls back to the default in the next step.
                    scriptEngine = defData.StructureCollection.getItemByName("SOLIDDESIGNER").FieldCollection.getItemByName2("scriptengine");
                    if (scriptEngine.Trim().Length == 0)
                    {
                        scriptEngine = "TelviDex.CScriptEngine";
                    }

                    methodName = defData.StructureCollection.getItemByName("SOLIDDESIGNER").FieldCollection.getItemByName2("functionmodule");
                    if (methodName.Trim().Length == 0)
                    {
                        methodName = "loadFromPDMP";
                    }

                    // The value is upper-cased before the case-sensitive compare, so true, True
                    // and TRUE all turn the switch on. Any other value leaves it off.
                    if (string.Compare(defData.StructureCollection.getItemByName("SOLIDDESIGNER").FieldCollection.getItemByName2("ExProcToInProc").ToUpper(), "TRUE",
                                       false) == 0)
                    {
                        exProcToInProc = true;
                    }

                    exProcToInProcMethod = defData.StructureCollection.getItemByName("SOLIDDESIGNER").FieldCollection.getItemByName2("ExProcToInProcMethod");
                    if (exProcToInProcMethod.Trim().Length == 0)
                    {
                        exProcToInProcMethod = "exProcToInProc";
                    }

                    // The connector is created by ProgID, and InitSolidDesigner is called
                    // late-bound with no arguments; its return value is ignored. If either step
                    // throws, no macro runs and the exception goes to errorhandler.
                    object connector = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("XPlmSolidDesignerConnector.CSolidDesigner", string.Empty));
                    NewLateBinding.LateCall(connector, null, "InitSolidDesigner", new object[0], null, null, null, true);


                    // The MethodName field always carries functionmodule, even when the
                    // ExProcToInProc method is the one run below.
                    iField.Name = "MethodName";
                    iField.Value = methodName;
                    iParameterList.FieldCollection.Add(iField);

                    iTable.Name = "EdmCmdDataCollection";

                    foreach (string selectedFile in selectedFiles)
                    {
                        // A name ending in .exe (case-sensitive) gets no row. Every other file
                        // gets its own field collection holding one ModelFullName field.
                        if (!selectedFile.EndsWith(".exe"))
                        {
                            IFieldCollection iFieldCollection = new CFieldCollectionClass();
                            IField iField1 = new CFieldClass();
                            iField1.Name = "ModelFullName";
                            iField1.Value = selectedFile;
                            iFieldCollection.Add(iField1);
                            iTable.Add(iFieldCollection);
                        }
                    }
                    iParameterList.TableCollection.Add(iTable);


                    // With ExProcToInProc set, the macro run is ExProcToInProcMethod on the same
                    // engine. The target method name still travels in the MethodName field.
                    if (exProcToInProc)
                    {
                        MGlobal.iUtilities.RunMacro(scriptEngine, exProcToInProcMethod, ref iParameterList, ref outputParameterList);
                    }
                    else
                    {
                        MGlobal.iUtilities.RunMacro(scriptEngine, methodName, ref iParameterList, ref outputParameterList);
                    }
                }
            }
            catch (Exception exception1)
            {
                ProjectData.SetProjectError(exception1);
                Exception exception = exception1;
                MUtilities.errorhandler(ref exception);
                ProjectData.ClearProjectError();
            }
            finally
            {
                MUtilities.logEnd();
            }
        }

        /// <summary>
        /// Reads the CREOPARAMETRIC settings and may start initscript. It then waits for the file
        /// named by the CreoParametricPDMPConnectionIdPIDFile property. Finally it sends
        /// MethodName, CALLBACKINPUTMETHOD and the file table to the global service. Unlike the
        /// SolidDesigner path, no file name is skipped.
        /// </summary>
        private static void _HandleCreo(string[] selectedFiles, ref CParameterList defData)
        {
            checked
            {
                try
                {
                    MUtilities.logStart();
                    string functionModule = string.Empty;
                    string showCommandWindowSetting = string.Empty;
                    bool showCommandWindow = false;
                    string timeOut = string.Empty;
                    // This starting value is always replaced: TryParse below stores either the
                    // parsed number or 0 on failure, and a failure then sets 30.
                    int maxTimeOut = 60000;
                    // Counts the one-second waits of the loop below, unless initType 2 sets it to
                    // maxTimeOut first.
                    long count = 0L;

                    // As on the SolidDesigner path, each level is checked and an early return
                    // still reaches logEnd in finally.
                    if (defData == null)
                    {
                        return;
                    }

                    if (defData.StructureCollection == null)
                    {
                        return;
                    }

                    if (defData.StructureCollection.getItemByName("CREOPARAMETRIC") == null)
                    {
                        return;
                    }

                    if (defData.StructureCollection.getItemByName("CREOPARAMETRIC").FieldCollection == null)
                    {
                        return;
                    }

                    if (defData.StructureCollection.getItemByName("CREOPARAMETRIC").FieldCollection.Count == 0)
                    {
                        return;
                    }

                    // Path of the file whose existence the wait loop polls for; whether initscript
                    // is launched also depends on it.
                    string configDataFile = MGlobal.iUtilities.GetProperty("CreoParametricPDMPConnectionIdPIDFile");

                    // Only the exact value 2, compared ordinally, can launch initscript. Any other
                    // value goes straight to the wait.
                    string initType = defData.StructureCollection.getItemByName("CREOPARAMETRIC").FieldCollection.getItemByName2("initType");
                    if (initType.Trim().Length == 0)
                    {
                        initType = "2";
                    }

                    // A whitespace-only value becomes empty. initscript is used only as the
                    // program to start when initType is 2.
                    string initscript = defData.StructureCollection.getItemByName("CREOPARAMETRIC").FieldCollection.getItemByName2("initscript");
                    if (initscript.Trim().Length == 0)
                    {
                        initscript = "";
                    }

                    _ = defData.StructureCollection.getItemByName("CREOPARAMETRIC").FieldCollection.getItemByName2("scriptengine").Trim().Length;

                    functionModule = defData.StructureCollection.getItemByName("CREOPARAMETRIC").FieldCollection.getItemByName2("functionmodule");
                    if (functionModule.Trim().Length == 0)
                    {
                        functionModule = "loadFromPDMP";
                    }

                    // Only a case-insensitive TRUE shows the script's window; a blank or any other
                    // value keeps it hidden.
                    showCommandWindowSetting = defData.StructureCollection.getItemByName("CREOPARAMETRIC").FieldCollection.getItemByName2("ShowCommandWindow");
                    if (showCommandWindowSetting.Trim().Length > 0)
                    {
                        if ("TRUE".Equals(showCommandWindowSetting.ToUpper()))
                        {
                            showCommandWindow = true;
                        }
                    }

                    _ = string.Compare(defData.StructureCollection.getItemByName("CREOPARAMETRIC").FieldCollection.getItemByName2("ExProcToInProc").ToUpper(), "TRUE", false);

                    _ = defData.StructureCollection.getItemByName("CREOPARAMETRIC").FieldCollection.getItemByName2("ExProcToInProcMethod").Trim().Length;

                    // inittimeout is the number of one-second waits. A blank value means 60, and a
                    // non-numeric value means 30.
                    timeOut = defData.StructureCollection.getItemByName("CREOPARAMETRIC").FieldCollection.getItemByName2("inittimeout");
                    if (timeOut.Trim().Length == 0)
                    {
                        timeOut = "60";
                    }

                    if (int.TryParse(timeOut, out maxTimeOut) == false)
                    {
                        maxTimeOut = 30;
                    }


                    // initscript is started only when a connection file is configured and does not
                    // exist yet. If the file already exists, or none is configured, count jumps to
                    // maxTimeOut so the loop makes a single one-second pass.
                    if (string.CompareOrdinal(initType, "2") == 0)
                    {
                        if (configDataFile != null && configDataFile.Trim().Length > 0 && File.Exists(configDataFile) == false)
                        {
                            // The started process is not waited on; the loop below polls for the
                            // connection file instead.
                            Process app = new Process();
                            app.StartInfo.FileName = initscript;
                            // CreateNoWindow only takes effect with UseShellExecute off, so both
                            // are set to hide the window.
                            if (showCommandWindow == false)
                            {
                                app.StartInfo.UseShellExecute = false;
                                app.StartInfo.CreateNoWindow = true;
                            }
                            app.Start();
                        }
                        else
                        {
                            count = maxTimeOut;
                        }
                    }

                    // Sleeps before each check and stops as soon as the file exists. With a
                    // timeout of 60 and count 0, that is at most 61 sleeps, about 61 seconds.
                    // Without a configured file the loop always runs to its limit. The request
                    // below is sent whether or not the file appeared.
                    while (count <= maxTimeOut)
                    {
                        System.Threading.Thread.Sleep(1000);
                        if (configDataFile != null && configDataFile.Trim().Length > 0 && File.Exists(configDataFile))
                        {
                            break;
                        }

                        count += 1L;
                    }

                    // MethodName and CALLBACKINPUTMETHOD both carry functionmodule, which defaults
                    // to loadFromPDMP.
                    IXPlmDocument iXPlmDocument = new CXPlmDocumentClass();
                    iXPlmDocument.ParameterList = new CParameterListClass();
                    iXPlmDocument.ParameterList.FieldCollection.AddField("MethodName", functionModule);
                    iXPlmDocument.ParameterList.FieldCollection.AddField("CALLBACKINPUTMETHOD", functionModule);

                    ITable iTable = new CTableClass();
                    iTable.Name = "EdmCmdDataCollection";

                    // Adds one row per file in argument order, each holding a ModelFullName field;
                    // a row is added to the table before its field is filled.
                    foreach (object fileName in selectedFiles)
                    {
                        IFieldCollection iFieldCollection = new CFieldCollectionClass();
                        iTable.Add(iFieldCollection);
                        iFieldCollection.AddField("ModelFullName", fileName);
                    }
                    // The table is stored as the value of a field named EdmCmdDataCollection, not
                    // in a table collection as on the SolidDesigner path.
                    iXPlmDocument.ParameterList.FieldCollection.AddField("EdmCmdDataCollection", iTable);

                    new CXPlmDocumentClass();
                    // The service (CLSID E6F61E29-17CA-43FE-B1C1-462488342224) is created as its class.
                    // Assigning its FieldCollection is what passes the request on.
                    CGlobalService globalService = new CGlobalService();
                    globalService.FieldCollection = iXPlmDocument.ParameterList.FieldCollection;
                }
                catch (Exception exception1)
                {
                    ProjectData.SetProjectError(exception1);
                    Exception exception = exception1;
                    MUtilities.errorhandler(ref exception);
                    ProjectData.ClearProjectError();
                }
                finally
                {
                    MUtilities.logEnd();
                }
            }
        }
    }
}
