using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.EnterpriseServices;
using XPlmAutoCADConnector;
using CalroTec;

using Autodesk.AutoCAD.Interop;
/**
 * Provides basic methods for AutoCAD Interop
 */
namespace SelroNex
{
    /// <summary>
    /// COM-side helpers that attach to a running application by ProgID. Each operation retries in a
    /// loop for as long as the call throws COMException (CreateDrawingNET and GetActiveDocumentNET
    /// only while AutoCAD is busy); other exceptions go to the caller.
    /// </summary>
    public static class AutoCADInteropHelper
    {
        /* This helper class helps you to interact with AutoCAD for runtime. It's simply a wrapper for some common COM-code.
         * Calls failing with a COMException are retried until they succeed, except as the summary above says.
         */

        // The COM error of a busy AutoCAD, which refuses the call for the moment.
        private const int RPC_E_CALL_REJECTED = unchecked((int)0x80010001);

        // Get AutoCAD progID
        private static string GetProgID()
        {
            return "AutoCAD.Application.24.1"; // AutoCAD 2019
        }

        private static AcadApplication GetRunningAcadApplication()
        {
            try
            {
                // No running-object table here (Mono has no COM): the running AutoCAD is the host of this
                // process, its COM application object. Every public method treats null as "not running".
                return (AcadApplication)Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication;
            }
            catch (COMException)
            {
                return null;
            }
        }

        // attach to the running application or start it, then make it visible
        public static void InitAutoCADNET()
        {
            AcadApplication acApp;

            acApp = GetRunningAcadApplication();

            if (acApp == null)
            {
                string acadProgID = GetProgID();

                Type acType = Type.GetTypeFromProgID(acadProgID);

                if (acType == null)
                {
                    throw new Exception("Can't find AcadApplication Type to progID " + acadProgID);
                }

                // The second argument true lets Activator also use a non-public constructor.
                acApp = (AcadApplication)Activator.CreateInstance(acType, true);
            }
            // There is no retry limit. If the application keeps refusing calls, this loop never
            // ends.
            while (true)
            {
                try
                {

                    if (!acApp.Visible)
                    {
                        acApp.Visible = true;
                    }
                    break;

                }
                catch (COMException)
                {
                    continue;
                }
            }
        }

        // autocad net creation, creates new tab for a given dwg-template
        public static IField CreateDrawingNET(string dwtName)
        {
            AcadApplication acApp;

            acApp = GetRunningAcadApplication();

            AcadDocument acadDocument;
            CalroTec.IField field;

            // No running application means null is returned and no instance is started.
            // InitAutoCADNET must be called first.
            if (acApp != null)
            {
                while(true)
                {
                    try
                    {
                        // A COMException that comes after Add has succeeded repeats the Add, and
                        // this can open a second document.
                        acadDocument = acApp.Documents.Add(dwtName);

                        field = new CalroTec.CFieldClass();

                        field.Name = "Document";
                        field.Value = acadDocument;
                        break;
                    }
                    catch (COMException ex)
                    {
                        // Only a busy AutoCAD is asked again; any other error, such as a
                        // template that is not found, reaches the caller.
                        if (ex.ErrorCode != RPC_E_CALL_REJECTED)
                        {
                            throw;
                        }
                        continue;
                    }
                }
            }
            else
            {
                return null;
            }
            return field;
        }

        /// <summary>
        /// Method to get all open docs in a NetFieldCollection
        /// </summary>
        /// <returns></returns>
        public static IFieldCollection GetOpenDocumentsNET() 
        {
            // If no application is running or no documents are open, this returns null, not an
            // empty collection.
            CalroTec.IFieldCollection collection = null;
            AcadApplication acApp = GetRunningAcadApplication();

            if (acApp != null)
            {
                while (true)
                {
                    try
                    {
                        // Reset on every retry so a partly filled collection from a failed pass is
                        // thrown away.
                        collection = null;
                        foreach (AcadDocument docItem in acApp.Documents)
                        {
                            if (collection == null)
                            {
                                collection = new CalroTec.CFieldCollectionClass();
                            }
                            collection.AddField("ModelFullName", docItem.FullName);
                        }
                        break;

                    }
                    catch (COMException)
                    {
                        continue;
                    }
                }
            }
            return collection;
        }

        /// <summary>
        /// Send command to a document-field, (call this in autocad via: (command --activedoc command-name)
        /// </summary>
        /// <param name="command"></param>
        /// <param name="pDisp"></param>
        public static void SendCommandNET(string command, Object pDisp)
        {
            AcadDocument acadDocument = pDisp as AcadDocument;
            while (true)
            {
                try
                {
                    if (acadDocument != null)
                    {
                        acadDocument.SendCommand(command);
                    }
                    else
                    {
                        // This plain Exception is not a COMException, so it skips the retry and
                        // goes to the caller.
                        throw new Exception("Failed to get Document Object.");
                    }
                    break;

                }
                catch (COMException)
                {
                    continue;
                }
            }
        }

        // discard all changes and close all documenta
        public static void CloseAllNET()
        {
            AcadApplication acApp;

            acApp = GetRunningAcadApplication();

            if (acApp != null)
            {
                while (true)
                {
                    try
                    {
                        // The documents are copied into an array first and closed afterwards.
                        // Closing while iterating the live Documents collection would change it
                        // during the loop.
                        int anzahl = acApp.Documents.Count;
                        IAcadDocument[] ziellist = new IAcadDocument[anzahl];

                        int i = 0;
                        foreach (IAcadDocument doc in acApp.Documents)
                        {
                            ziellist[i] = doc;
                            i++;
                        }

                        i = 0;
                        while (i < anzahl)
                        {
                            // The false argument closes without saving, so changes are lost. If a
                            // retry happens after some documents closed, the pass starts again
                            // with a new count.
                            ziellist[i].Close(false);
                            i++;
                        }
                        break;

                    }
                    catch (COMException)
                    {
                        continue;
                    }
                }
            }
        }


        // close specific document
        public static void CloseNET(Object pDisp)
        {
            AcadApplication acApp;
            AcadDocument acadDocument = pDisp as AcadDocument;

            acApp = GetRunningAcadApplication();

            if (acApp != null)
            {
                while (true)
                {
                    try
                    {
                        // A null or non-AcadDocument pDisp throws out of the loop below. When no
                        // application is running, nothing happens and no exception is thrown.
                        if (acadDocument != null)
                        {
                            acadDocument.Close(false);
                        }
                        else
                        {
                            throw new Exception("Failed to get Document Object.");
                        }
                        break;

                    }
                    catch (COMException)
                    {
                        continue;
                    }
                }
            }
        }

        // close autocad app
        public static void QuitNET()
        {
            AcadApplication acApp;

            acApp = GetRunningAcadApplication();

            if (acApp != null)
            {
                while (true)
                {
                    try
                    {
                        acApp.Quit();
                        break;

                    }
                    catch (COMException)
                    {
                        continue;
                    }
                }
            }
        }


        //get process id of the process owning a window
        [DllImport("user32.dll", SetLastError = true)]
        private static extern uint GetWindowThreadProcessId(IntPtr hWnd, out uint lpdwProcessId);

        // returns the process id of the running application
        public static IField GetProcessHandleNET()
        {
            AcadApplication acApp;

            acApp = GetRunningAcadApplication();


            if (acApp != null)
            {
                while (true)
                {
                    try
                    {
                        uint processId;
                        GetWindowThreadProcessId((IntPtr)acApp.HWND, out processId);

                        // A zero process id neither returns nor throws, so the loop tries again
                        // with no limit until a non-zero id is found.
                        if (processId != 0)
                        {
                            CalroTec.IField field;

                            field = new CalroTec.CFieldClass();

                            field.Name = "Handle";
                            // The process id is returned as a decimal string, for example 4712
                            // becomes "4712".
                            field.Value = Convert.ToString(processId);
                            return field;
                        }
                    }
                    catch (COMException)
                    {
                        continue;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Method to get the current document as IField
        /// </summary>
        /// <returns></returns>
        public static IField GetActiveDocumentNET()
        {
            AcadApplication acApp;

            acApp = GetRunningAcadApplication();


            if (acApp != null)
            {
                while (true)
                {
                    try
                    {
                        CalroTec.IField field;
                        field = new CalroTec.CFieldClass();

                        field.Name = "ModelDispatch";
                        field.Value = acApp.ActiveDocument;
                        return field;
                    }
                    catch (COMException ex)
                    {
                        // Only a busy AutoCAD is asked again; any other error, such as no
                        // open document, gives null.
                        if (ex.ErrorCode != RPC_E_CALL_REJECTED)
                        {
                            return null;
                        }
                        continue;
                    }
                }
            }
            return null;
        }

        private static void ThrowNotSupportedException()
        {
            string message = "Not supported AutoCAD-Version.";

            throw new NotSupportedException(message);
        }
    }
}
