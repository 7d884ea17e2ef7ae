/*
 * Opens and closes drawings in-process through AutoCAD's document manager, and drags a block
 * reference into place with a jig. Open and Close send each failure to the PLM connector given by
 * SetComConnector. ErrorHandling first turns the exception and all its inner exceptions into one
 * text, and the failure is then thrown again as a COMException that wraps the original. Until
 * SetComConnector has been called, all logging is skipped without notice. CAutoCADUtil sets
 * CoreConnect and the core object's back-link when it is constructed.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;
using Exception = System.Exception;

namespace SelroNex
{
    class CAutoCADNoneCoreConnect : IAutoCADNoneCoreConnect
    {
        /// <summary>
        /// Back-link to the core object, assigned by CAutoCADUtil; nothing in this class reads it.
        /// </summary>
        private CAutoCADCoreConnect m_CoreConnect;
        /// <summary>
        /// CoreConnectObject (which depends on NoneCoreConnectObject)
        /// </summary>
        public CAutoCADCoreConnect CoreConnect { get => m_CoreConnect; set => m_CoreConnect = value; }

        // to be called to give log messages to plm-level
        private XPlmAutoCADConnector.IAutoCAD m_ComConnector;

        // recursive error-splitting
        private void ErrorHandling(Exception ex, StringBuilder sb)
        {
            // A null builder gets a fresh local one whose text the caller never sees, so Open and
            // Close each pass in their own.
            if (sb == null)
            {
                sb = new StringBuilder();
            }
            sb.AppendLine(ex.Message);
            sb.AppendLine(ex.StackTrace);
            // The recursion walks the whole InnerException chain: an outer exception with one
            // inner exception yields four lines, in order outer message, outer stack trace, inner
            // message, inner stack trace.
            if (ex.InnerException != null)
            {
                ErrorHandling(ex.InnerException, sb);
            }
        }

        // set the ComConnector to this class
        public void SetComConnector(ref XPlmAutoCADConnector.IAutoCAD comConnector)
        {
            // Only the reference is kept; a null connector switches off every log call in this
            // class.
            m_ComConnector = comConnector;
        }


        // paste a log-message onto the Connector
        private void WriteLog(int loglevel, String message, String logType)
        {
            if (m_ComConnector != null)
            {
                m_ComConnector.WriteLogMessage(loglevel, message, logType);
            }
        }


        /// <summary>
        ///  main opener-method, opens the drawing at the given path
        /// </summary>
        /// <param name="modelPath"></param>
        /// <returns></returns>
        public Object Open(String modelPath)
        {
            // the returning object, opened by AutoCAD
            Document pDisp = null;

            try
            {
                DocumentCollection myDocs = Application.DocumentManager;

                // error log messages, comment out when needed
                if (m_ComConnector != null) { m_ComConnector.WriteLogMessage(100, "Open before Exists", "dbg"); }
                if (m_ComConnector != null) { m_ComConnector.WriteLogMessage(100, modelPath, "dbg"); }

                // A missing file is not treated as an error: pDisp stays null and Open returns
                // null without logging a failure.
                if (File.Exists(modelPath))
                {
                    // error log messages, comment out when needed
                    if (m_ComConnector != null) { m_ComConnector.WriteLogMessage(100, "Open before Open", "dbg"); }

                    // The second argument, false, opens the drawing writable rather than
                    // read-only.
                    pDisp = myDocs.Open(modelPath, false);
                }
            }
            catch (Exception ex)
            {
                // The flattened chain goes both to the error log and into the new COMException's
                // message, and the original exception is kept as its InnerException.
                StringBuilder sb = new StringBuilder();
                ErrorHandling(ex, sb);
                if(m_ComConnector != null) { m_ComConnector.WriteLogMessage(10, "Exception: " + sb.ToString(), "err"); }
                throw new COMException("Error in Function SelroNex.ExecuteMacro(string filename, string macroname, object container) " + sb.ToString(), ex);
            }
            return pDisp;
        }
        /// <summary>
        /// main closer-method, allows the option to save
        /// </summary>
        /// <param name="pDisp">The opened document</param>
        /// <param name="bSaveChanges">If the document shoud be saved upon closing</param>
        public void Close(Object pDisp, bool bSaveChanges)
        {
            WriteLog(10, "---> method Close(Object pDisp, bool bSaveChanges)", "inf");
            try
            {
                // A pDisp that is not a Document fails this cast. A null passes the cast and fails
                // inside the private Close instead. Both cases leave through the catch as a
                // COMException.
                Document document = (Document)pDisp;
                Close(document, bSaveChanges);
            }
            catch (Exception ex)
            {
                StringBuilder sb = new StringBuilder();
                ErrorHandling(ex, sb);
                if (m_ComConnector != null) { m_ComConnector.WriteLogMessage(10, "Exception: " + sb.ToString(), "err"); }
                throw new COMException("Error in Function SelroNex.ExecuteMacro(string filename, string macroname, object container) " + sb.ToString(), ex);
            }
            // This closing log line is written only when no exception occurred.
            WriteLog(10, "<--- method Close(Object pDisp, bool bSaveChanges)", "inf");
        }

        // logic for saving+closing or closing without saving
        private void Close(Document doc, bool bSaveChanges)
        {
            // False discards all changes; true saves under the document's current Name and then
            // closes.
            if (!bSaveChanges)
            {
                doc.CloseAndDiscard();
            } else {
                doc.CloseAndSave(doc.Name);
            }
        }


        /**
         * converting main, inserts block at given point
         * see http://adndevblog.typepad.com/autocad/2013/04/inserting-blocks-into-the-current-document-with-an-html-based-ui.html
         */
        public void Insert(Document doc, Editor ed, BlockReference blockRef)
        {
            doc.Window.Focus();
            MoveBlockJig moveBlockJig = new MoveBlockJig(blockRef);
            // The result of Drag is not read; the block keeps whatever position Update last set.
            ed.Drag(moveBlockJig);
        }

        /// <summary>
        /// EntityJig that moves the block reference passed to its constructor to each sampled
        /// cursor point.
        /// </summary>
        class MoveBlockJig : EntityJig
        {
            /// <summary>
            /// The last sampled point. It starts as the default Point3d, the origin, so a first
            /// sample at exactly 0,0,0 reports NoChange.
            /// </summary>
            Point3d currentPoint;

            public MoveBlockJig(BlockReference BlockRef) : base(BlockRef)
            {
            }

            protected override SamplerStatus Sampler(JigPrompts prompts)
            {
                JigPromptPointOptions options = new JigPromptPointOptions();
                // 3D coordinates are accepted, while negative and zero responses are refused.
                options.UserInputControls = (UserInputControls.Accept3dCoordinates
                                | UserInputControls.NoNegativeResponseAccepted
                                | UserInputControls.NoZeroResponseAccepted);

                options.Message = "\nSpecify insertion point: ";
                PromptPointResult result = prompts.AcquirePoint(options);

                // An unchanged point returns NoChange, so AutoCAD skips Update and the redraw for
                // the same position.
                if (currentPoint == result.Value)
                {
                    return SamplerStatus.NoChange;
                }

                currentPoint = result.Value;
                return SamplerStatus.OK;
            }

            protected override bool Update()
            {
                try
                {
                    // Update only sets Position; any failure, such as a cast error, returns false
                    // instead of throwing into the drag.
                    BlockReference blRef = (BlockReference)Entity;

                    blRef.Position = currentPoint;
                }
                catch (Exception)
                {
                    return false;
                }

                return true;
            }

            /// <summary>
            /// Returns the jig's entity, which is the block reference given to the constructor.
            /// </summary>
            public Entity GetEntity()
            {
                return Entity;
            }
        }
    }
}
