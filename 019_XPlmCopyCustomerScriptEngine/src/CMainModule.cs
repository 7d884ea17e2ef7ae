/*
 * Holds the handlers that the script engine calls by name, each taking an input and an output
 * document. The test handlers show a message box and then do one of three things: leave the output
 * alone, fill its RETURN structure with a type code and message, or throw. This lets a caller
 * exercise each outcome. PostAction_initApplication copies an application object supplied by the
 * host into the shared MGlobal state. TestComLog drives the shared logger through an enter, info,
 * parameter dump and leave sequence.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace XPlmCopyCustomerScriptEngine
{
    [System.Runtime.InteropServices.ComVisible(false)]
    public class CMainModule
    {

        #region "Tests..."
        public void testSuccess(ref CalroTec.CXPlmDocument pInput, ref CalroTec.CXPlmDocument pOutput)
        {
            try
            {
                Interaction.MsgBox("testSuccess", MsgBoxStyle.OkOnly, null);
            }
            catch (Exception ex)
            {
                // Records the exception in the Visual Basic Err object and then rethrows it
                // unchanged; every handler here ends the same way.
                ProjectData.SetProjectError(ex);
                throw;
            }
        }
        public void testAbort(ref CalroTec.CXPlmDocument pInput, ref CalroTec.CXPlmDocument pOutput)
        {
            try
            {
                Interaction.MsgBox("testAbort", MsgBoxStyle.OkOnly, null);
                // Type code "A" with a message reports an abort; the output must already contain a
                // RETURN structure with TYPE and MESSAGE fields, because this handler does not
                // create them.
                pOutput.ParameterList.StructureCollection.getItemByName("RETURN").FieldCollection.getItemByName("TYPE").Value = "A";
                pOutput.ParameterList.StructureCollection.getItemByName("RETURN").FieldCollection.getItemByName("MESSAGE").Value = "Abort Message";
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                throw;
            }
        }
        public void testError(ref CalroTec.CXPlmDocument pInput, ref CalroTec.CXPlmDocument pOutput)
        {
            try
            {
                Interaction.MsgBox("testError", MsgBoxStyle.OkOnly, null);
                // Uses the same RETURN fields as testAbort, with type code "E" to report an error
                // instead.
                pOutput.ParameterList.StructureCollection.getItemByName("RETURN").FieldCollection.getItemByName("TYPE").Value = "E";
                pOutput.ParameterList.StructureCollection.getItemByName("RETURN").FieldCollection.getItemByName("MESSAGE").Value = "Error Message";
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                throw;
            }
        }
        public void testException(ref CalroTec.CXPlmDocument pInput, ref CalroTec.CXPlmDocument pOutput)
        {
            try
            {
                Interaction.MsgBox("testException", MsgBoxStyle.OkOnly, null);
                // The exception is caught by this method's own catch and rethrown from there, so
                // it reaches the caller through RunMacro2's catch as well.
                throw new System.Exception("My Exception");
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                throw;
            }
        }
        #endregion

        #region "Initialize"
        /// <summary>
        /// Replaces whatever MGlobal.xplmApp already holds, such as the object
        /// MUtilities.initApplication created, with the application the host passes in the XPlmApp
        /// field.
        /// </summary>
        public void PostAction_initApplication(ref CalroTec.CXPlmDocument pInput, ref CalroTec.CXPlmDocument pOutput)
        {
            try
            {
                // Get reference to XPlm Application object
                try
                {
                    // If the field is absent, the shared reference keeps its current value; a
                    // value of another type fails the cast and falls to the inner catch.
                    if (pInput.ParameterList.FieldCollection.getItemByName("XPlmApp") != null)
                        MGlobal.xplmApp = (SolmeTro.CXPlmComApplication)pInput.ParameterList.FieldCollection.getItemByName("XPlmApp").Value;
                }
                catch (Exception ex)
                {
                    // A failure reading the field is logged if a logger exists and then cleared,
                    // so the call still succeeds without the host's object.
                    ProjectData.SetProjectError(ex);
                    if (MGlobal.xplmLogger != null)
                        MGlobal.xplmLogger.WriteError(MGlobal.xplmLoggerTag, (int)MGlobal.xplmLogLevels.ErrorLevel, ex.ToString());
                    ProjectData.ClearProjectError();
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                throw;
            }
        }
        #endregion

        #region "XPlmCom Log"
        public void TestComLog(ref CalroTec.CXPlmDocument pInput, ref CalroTec.CXPlmDocument pOutput)
        {
            try
            {
                // With no logger, the lifted comparison null < 1 is false and no box appears; with
                // LogLevel 0 the box appears, but the logging calls below still run.
                if (MGlobal.xplmLogger?.LogLevel < 1)
                    Interaction.MsgBox("XPlmComlog is not Enabled", MsgBoxStyle.OkOnly, null);

                // Each entry carries a level from MGlobal.xplmLogLevels: 10 for enter and leave,
                // 100 for the info line and 1000 for the input parameter dump.
                MGlobal.xplmLogger?.Enter(MGlobal.xplmLoggerTag, (int)MGlobal.xplmLogLevels.EnterLeaveLevel, System.Reflection.MethodBase.GetCurrentMethod().Name);
                MGlobal.xplmLogger?.WriteInfo(MGlobal.xplmLoggerTag, (int)MGlobal.xplmLogLevels.InfoLevel, "Test log message from CSE");
                MGlobal.xplmLogger?.WriteParameterList(MGlobal.xplmLoggerTag, (int)MGlobal.xplmLogLevels.DebugLevel, pInput.ParameterList);
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // The error is logged before rethrowing, and the finally block still writes the
                // matching Leave entry.
                MGlobal.xplmLogger?.WriteError(MGlobal.xplmLoggerTag, (int)MGlobal.xplmLogLevels.ErrorLevel, ex.ToString());
                throw;
            }
            finally
            {
                MGlobal.xplmLogger?.Leave(MGlobal.xplmLoggerTag, (int)MGlobal.xplmLogLevels.EnterLeaveLevel);
            }
        }
        #endregion

        #region "RunMacro2"
        /// <summary>
        /// These hooks take the interface document type and do nothing, so a dispatch to any of
        /// them by name completes as a no-op.
        /// </summary>
        public void PreAction_RunMacro(ref CalroTec.IXPlmDocument pInput, ref CalroTec.IXPlmDocument pOutput)
        {
        }
        public void PostAction_RunMacro(ref CalroTec.IXPlmDocument pInput, ref CalroTec.IXPlmDocument pOutput)
        {
        }
        public void PreAction_RunMacro2(ref CalroTec.IXPlmDocument pInput, ref CalroTec.IXPlmDocument pOutput)
        {
        }
        public void PostAction_RunMacro2(ref CalroTec.IXPlmDocument pInput, ref CalroTec.IXPlmDocument pOutput)
        {
        }
        #endregion
        public void OnBeforeInvokeDialog(ref CalroTec.IXPlmDocument pInput, ref CalroTec.IXPlmDocument pOutput)
        {
        }
        public void OnAfterInvokeDialog(ref CalroTec.IXPlmDocument pInput, ref CalroTec.IXPlmDocument pOutput)
        {
        }
        public void QueryNewDocumentNumber(ref CalroTec.IXPlmDocument pInput, ref CalroTec.IXPlmDocument pOutput)
        {
        }
        public void QueryNewDrawingNumber(ref CalroTec.IXPlmDocument pInput, ref CalroTec.IXPlmDocument pOutput)
        {
        }
        public void QueryNewPartNumber(ref CalroTec.IXPlmDocument pInput, ref CalroTec.IXPlmDocument pOutput)
        {
        }

        #region "Update Related"

        public void OnBefore_UpdateRelatedDrawings(ref CalroTec.IXPlmDocument pInput, ref CalroTec.IXPlmDocument pOutput)
        {
        }

        public void OnAfter_UpdateRelatedDrawings(ref CalroTec.IXPlmDocument pInput, ref CalroTec.IXPlmDocument pOutput)
        {
        }

        public void OnBefore_UpdateRelatedParts(ref CalroTec.IXPlmDocument pInput, ref CalroTec.IXPlmDocument pOutput)
        {
        }

        public void OnAfter_UpdateRelatedParts(ref CalroTec.IXPlmDocument pInput, ref CalroTec.IXPlmDocument pOutput)
        {
        }

        #endregion

    }
}
