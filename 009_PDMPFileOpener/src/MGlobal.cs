/*
 * Holds the state the other modules share: the log manager, its tag name, the utilities instance,
 * and the error-handling settings.
 */
using Microsoft.VisualBasic.CompilerServices;

namespace PDMPFileOpener
{
    [StandardModule]
    internal sealed class MGlobal
    {
        public static XPlmComLog.LogManager xplmComLogging;
        public static string pdmpLoggingTagName = "PDMPFileOpener";
        public static SolmeTro.IXPlmUtilities iUtilities = new SolmeTro.CXPlmUtilitiesClass();
        public static string errorMessage;
        public static long errorHandlerType;
    }
}
