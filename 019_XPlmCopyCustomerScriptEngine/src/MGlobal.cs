/*
 * Shared static state: the application reference, the error mode and message used by
 * MUtilities.errorhandler, and the logger with its tag and levels.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace XPlmCopyCustomerScriptEngine
{
    internal sealed class MGlobal
    {
        public static SolmeTro.CXPlmComApplication xplmApp;

        public static string errorMessage;
        /// <summary>
        /// 0 shows errors in a message box and 1 stores them in errorMessage; any other value only
        /// clears the error.
        /// </summary>
        public static long errorHandlerType;

        #region XPlmComLog
        public static XPlmComLog.ILogManager xplmLogger = null;
        public static string xplmLoggerTag = "XPlmCopyCSE";
        public enum xplmLogLevels : int
        {
            ErrorLevel = 1,
            EnterLeaveLevel = 10,
            InfoLevel = 100,
            DebugLevel = 1000
        };
        #endregion
    }
}
