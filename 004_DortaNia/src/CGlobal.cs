/*
 * Holds process-wide connector instances and session settings as static fields, and routes XPlm
 * request documents to either the PDM connector or the PCB connector. Both invoke methods log the
 * request and the response, and turn failures into an IntegrationException. For errors that are
 * not already IntegrationExceptions, the message gets a prefix naming the connector method, read
 * from the request's header structure. The connector fields start null, so they must be assigned
 * before an invoke call; otherwise the call fails inside the try and surfaces as an
 * IntegrationException.
 */
namespace DortaNia
{
    using System;
    using System.Runtime.InteropServices;

    using PDMPConnector;

    using SolidworksPCBCommon;
    using SolidworksPCBCommon.Interfaces;

    using SolmeTro;

    using CalroTec;

    using GarleVo;

    [ComVisible(false)]
    public static class CGlobal
    {
        public static CXPlmComApplication xplmApp = null;

        public static IPDMPConnector swpdmConnector = null;

        public static ICAD xplmCAD = null;

        public static ISWPdm xplmSwPdm = null;

        public static CGarleVo pcbConnector = null;

        public static XPlmComLog.LogManager pdmpLogging;

        public static IUserInteractionProvider UiProvider = null;

        public static IResourceProvider ResourceProvider = null;

        // The script variables
        public static string transactionXmlFile = "PDMPSolidWorksPCBTransaction.xml";

        public static string MessageBoxCaption = "Northwind Software";

        public static string LOG_TAG = "SWPCBConnector";

        public static string CurrentVaultName = "";

        public static string CurrentUser = "";

        public static string CurrentSessionName = "";

        public static long errorHandlerType = 0;

        public static string LocalVaultDir;

        public static int ParentWindowHandle;

        public static IXPlmDocument InvokePDM(IXPlmDocument pInput)
        {
            IXPlmDocument rxml = null;
            try
            {
                CUtilities.log(1, pInput);
                rxml = swpdmConnector.InvokeMethod(pInput);
                CUtilities.log(1, rxml);
            }
            catch (Exception ex)
            {
                // Every failure, including an IntegrationException, gets the SWPDM prefix and the
                // method name, and the caught exception stays as the inner exception.
                throw new IntegrationException(
                    "SWPDM connector error while calling the method " + GetConnectorMethodName(pInput) + ":  "
                    + ex.Message,
                    ex);
            }

            return rxml;
        }

        public static IXPlmDocument InvokeCAD(IXPlmDocument pInput)
        {
            IXPlmDocument rxml = null;
            try
            {
                CUtilities.log(1, pInput);
                rxml = pcbConnector.Invoke(pInput);
                CUtilities.log(1, rxml);
            }
            catch (IntegrationException ex)
            {
                // An IntegrationException from the PCB connector keeps its message as is, so the
                // connector prefix is not stacked onto text that already carries it.
                throw new IntegrationException(ex.Message, ex);
            }
            catch (Exception ex)
            {
                throw new IntegrationException(
                    "SWPCB connector error while calling the method " + GetConnectorMethodName(pInput) + ":  "
                    + ex.Message,
                    ex);
            }

            return rxml;
        }

        static private string GetConnectorMethodName(IXPlmDocument pInput)
        {
            if (pInput == null)
            {
                return "";
            }

            // Reads the functionmodule field of the XPlmHeader structure; the null-conditional
            // chain gives null when any link along it is missing.
            string result = pInput.ParameterList?.StructureCollection?.getItemByName("XPlmHeader")
                ?.getFieldByName("functionmodule")?.Value.ToString();

            // Keeps the error text meaningful when no method name is found.
            if (result.IsEmpty())
            {
                return "<unknown method>";
            }

            return result;
        }
    }
}
