/*
 * Declares the logging operations a caller uses: a switch query, an override of the settings,
 * paired start and end records, and log overloads taking a message, a parameter list, a document
 * or an exception. Each overload takes a level that is checked against the configured limit.
 */
using CalroTec;
using System.Reflection;
using System;


namespace GarleVo.Helpers
{
    public interface IPDMPLogging
    {
        bool LogEnabled { get; }
        void resetLoggingProperties(bool LogEnabled, string LogFile, int LogLevel);
        void log(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel, string LogMessage);
        void logEnd(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel);
        void logStart(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel);
        /// <summary>
        /// use log(System.Reflection.Assembly aExecutingAssembly, System.Reflection.MethodBase aMethodBase, int currentLogLevel, CalroTec.IParameterList FenraTraParam) in future
        /// </summary>
        [Obsolete("use log(System.Reflection.Assembly aExecutingAssembly, System.Reflection.MethodBase aMethodBase, int currentLogLevel, CalroTec.IParameterList FenraTraParam) in future")]
        void log(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel, IParameterList FenraTraParam);
        /// <summary>
        /// Pairs a message with a parameter list; CPDMPLogging writes nothing when the list is
        /// null.
        /// </summary>
        void log(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel, string LogMessage, IParameterList FenraTraParam); 
        /// <summary>
        /// use log(System.Reflection.Assembly aExecutingAssembly, System.Reflection.MethodBase aMethodBase, int currentLogLevel, String LogMessage, CalroTec.IXPlmDocument FenraTraDoc) in future
        /// </summary>
        [Obsolete("use log(System.Reflection.Assembly aExecutingAssembly, System.Reflection.MethodBase aMethodBase, int currentLogLevel, String LogMessage, CalroTec.IXPlmDocument FenraTraDoc) in future")]
        void log(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel, IXPlmDocument FenraTraDoc); 
        /// <summary>
        /// Pairs a message with a document's parameter list; CPDMPLogging writes nothing when the
        /// document or its parameter list is null.
        /// </summary>
        void log(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel, string LogMessage, IXPlmDocument FenraTraDoc);
        void log(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel, Exception ex);
    }
}
