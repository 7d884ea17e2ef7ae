/*
 * Wraps the shared log manager from MGlobal and turns caught exceptions into log entries. The
 * helpers write only when the manager exists and is enabled; the text overload can skip the
 * enabled check. initXPlmComLog creates and configures the manager from utilities properties, so
 * it has to run first. logStart and logEnd bracket a method's work and take the caller's name from
 * the stack. The log overloads write text, parameter lists or errors under the same tag.
 * errorhandler logs a shortened exception text and, depending on MGlobal.errorHandlerType, also
 * prints the message or keeps it in MGlobal.errorMessage.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Text;
using SolmeTro;
using XPlmComLog;

namespace PDMPFileOpener
{
    [StandardModule]
    internal sealed class MUtilities
    {
        /// <summary>
        /// The formatted exception is always passed to log at level 1, which writes it only if
        /// logging is enabled. errorHandlerType 0 also prints the bare message to the console. A
        /// value of 1 stores the message in MGlobal.errorMessage for later reading. Any other value
        /// only logs.
        /// </summary>
        public static void errorhandler(ref Exception exception)
        {
            string message = exception.Message;
            string exceptionString = FormatExceptionToString(ref exception);
            // Resets the Visual Basic Err object so the handled exception does not stay visible
            // through it.
            Information.Err().Clear();

            switch (MGlobal.errorHandlerType)
            {
                case 0L:
                    log(1, exceptionString, false);
                    Console.WriteLine(message);
                    break;
                case 1L:
                    log(1, exceptionString, false);
                    MGlobal.errorMessage = message;
                    break;
                default:
                    log(1, exceptionString, false);
                    break;
            }
        }

        private static string FormatExceptionToString(ref Exception ex)
        {
            checked
            {
                string result;
                try
                {
                    StringBuilder sb = new StringBuilder();
                    // Splitting on '\r' removes only the carriage returns. The '\n' stays at the
                    // start of the next piece, so the appended lines remain separated.
                    string[] stackTraceLines = ex.ToString().Split('\r');
                    // Matches an optional drive letter followed by one or more segments, each
                    // starting with \ or / and made of word characters or dots. Only the first
                    // match in a line is used, but Replace swaps every occurrence of that text in
                    // the line.
                    string regexPattern = @"((?:[a-zA-Z]\:){0,1}(?:[\\/][\w.]+){1,})";
                    foreach (string stackTraceLine in stackTraceLines)
                    {
                        string line = stackTraceLine;
                        Match m = Regex.Match(line, regexPattern, RegexOptions.IgnoreCase);
                        if (m.Success)
                        {
                            string fileName = "";
                            try
                            {
                                fileName = Path.GetFileName(m.Value);
                            }
                            catch (Exception exception1)
                            {
                                ProjectData.SetProjectError(exception1);
                                Exception ex1 = exception1;
                                // When Path.GetFileName rejects the text, the utilities' own
                                // GetNameByPath is tried. If that fails too, fileName stays empty
                                // and the whole path is removed from the line.
                                try
                                {
                                    fileName = ((IXPlmUtilities)new CXPlmUtilitiesClass()).GetNameByPath(m.Value);
                                }
                                catch (Exception exception2)
                                {
                                    ProjectData.SetProjectError(exception2);
                                    Exception ex2 = exception2;
                                    ProjectData.ClearProjectError();
                                }
                                ProjectData.ClearProjectError();
                            }
                            line = line.Replace(m.Value, fileName);
                        }
                        sb.Append(line);
                    }
                    result = sb.ToString();
                }
                catch (Exception ex1)
                {
                    ProjectData.SetProjectError(ex1);
                    Exception ex2 = ex1;
                    // Falls back to the plain message so that a failure while formatting does not
                    // escape into errorhandler.
                    result = ex.Message;
                    ProjectData.ClearProjectError();
                }
                return result;
            }
        }


        /// <summary>
        /// Frame 1 of a new stack trace is the method that called logStart, so that method's name
        /// is what Enter records. The default level 1 matches the parameterless logEnd.
        /// </summary>
        public static void logStart()
        {
            if (MGlobal.xplmComLogging != null && MGlobal.xplmComLogging.Enabled)
            {
                MethodBase firstMethodBase = new StackTrace().GetFrame(1).GetMethod();
                MGlobal.xplmComLogging.Enter(MGlobal.pdmpLoggingTagName, 1, firstMethodBase.Name);
            }
        }

        /// <summary>
        /// Same as logStart but at the given level; pair it with logEnd at the same level.
        /// </summary>
        public static void logStart(int level)
        {
            if (MGlobal.xplmComLogging != null && MGlobal.xplmComLogging.Enabled)
            {
                MethodBase firstMethodBase = new StackTrace().GetFrame(1).GetMethod();
                MGlobal.xplmComLogging.Enter(MGlobal.pdmpLoggingTagName, level, firstMethodBase.Name);
            }
        }

        /// <summary>
        /// Closes the entry opened by logStart. The callers here put it in a finally block, so it
        /// also runs on early returns and after exceptions.
        /// </summary>
        public static void logEnd()
        {
            if (MGlobal.xplmComLogging != null && MGlobal.xplmComLogging.Enabled)
            {
                MGlobal.xplmComLogging.Leave(MGlobal.pdmpLoggingTagName, 1);
            }
        }

        public static void logEnd(int level)
        {
            if (MGlobal.xplmComLogging != null && MGlobal.xplmComLogging.Enabled)
            {
                MGlobal.xplmComLogging.Leave(MGlobal.pdmpLoggingTagName, level);
            }
        }

        /// <summary>
        /// ignoreLogEnabled lets a message through while logging is disabled. The call still goes
        /// to MGlobal.xplmComLogging, which initXPlmComLog creates.
        /// </summary>
        public static void log(int level, string message, bool ignoreLogEnabled = false)
        {
            if ((MGlobal.xplmComLogging != null && MGlobal.xplmComLogging.Enabled) || ignoreLogEnabled)
            {
                MGlobal.xplmComLogging.WriteInfo(MGlobal.pdmpLoggingTagName, level, message);
            }
        }

        public static void log(int level, CalroTec.IXPlmDocument doc)
        {
            if (MGlobal.xplmComLogging != null && MGlobal.xplmComLogging.Enabled)
            {
                MGlobal.xplmComLogging.WriteParameterList(MGlobal.pdmpLoggingTagName, level, doc.ParameterList, true);
            }
        }

        public static void log(int level, CalroTec.IParameterList parameterList)
        {
            if (MGlobal.xplmComLogging != null && MGlobal.xplmComLogging.Enabled)
            {
                MGlobal.xplmComLogging.WriteParameterList(MGlobal.pdmpLoggingTagName, level, parameterList, true);
            }
        }

        /// <summary>
        /// Writes the full ex.ToString() as an error entry, paths included, unlike errorhandler,
        /// which logs the shortened form.
        /// </summary>
        public static void log(int level, Exception ex)
        {
            if (MGlobal.xplmComLogging != null && MGlobal.xplmComLogging.Enabled)
            {
                MGlobal.xplmComLogging.WriteError(MGlobal.pdmpLoggingTagName, level, ex.ToString());
            }
        }

        /// <summary>
        /// Returns true when logging is enabled but no log file is set, or when Create reports
        /// success. Returns false when the manager was already enabled, when EnablePDMPLogging is
        /// not true, or when reading the settings throws; that exception goes through errorhandler.
        /// </summary>
        public static bool initXPlmComLog()
        {
            bool result = false;

            try
            {
                // A manager kept from an earlier call is reused, so a repeated call on an enabled
                // manager only writes Log Initialized at level 10.
                if (MGlobal.xplmComLogging == null)
                {
                    MGlobal.xplmComLogging = new LogManager();
                }

                if ((MGlobal.xplmComLogging != null && MGlobal.xplmComLogging.Enabled))
                {
                    log(10, "Log Initialized");
                }
                else
                {
                    string enableLogging = MGlobal.iUtilities?.GetProperty("EnablePDMPLogging");
                    string logLevel = MGlobal.iUtilities?.GetProperty("PDMPLogLevel");
                    string logFile = MGlobal.iUtilities?.GetProperty("PDMPLogFile");
                    string includeDate = MGlobal.iUtilities?.GetProperty("PDMPLogIncludeDate");
                    string logType = MGlobal.iUtilities?.GetProperty("PDMPLogType");

                    // Convert.ToBoolean treats a null property as false. A value that is neither
                    // true nor false, such as an empty string or yes, throws FormatException and
                    // lands in the catch below. A non-numeric PDMPLogLevel does the same.
                    bool enableLoggingBool = Convert.ToBoolean(enableLogging);
                    int logLevelInt = 0;
                    if (!string.IsNullOrEmpty(logLevel))
                    {
                        logLevelInt = Convert.ToInt32(logLevel);
                    }
                    if (enableLoggingBool)
                    {
                        if (string.IsNullOrEmpty(logFile))
                        {
                            // Logging is wanted but no file is configured, so the method reports
                            // success without creating a log.
                            return true;
                        }
                        if (string.IsNullOrEmpty(logType))
                        {
                            logType = "SharedXMLAppendLog";
                        }

                        CalroTec.IFieldCollection logData = new CalroTec.CFieldCollectionClass();
                        logData.AddField("File", logFile);
                        logData.AddField("Type", logType);
                        logData.AddField("LogLevel", logLevelInt);
                        logData.AddField("IncludeDate", includeDate);
                        logData.AddField("Title", Assembly.GetExecutingAssembly().FullName);
                        // Produces text such as V.1.2.0.0 from the version of the assembly that
                        // contains MainModule.
                        logData.AddField("Version", string.Format("V.{0}", Assembly.GetAssembly(typeof(MainModule)).GetName().Version));
                        // Registers pdmpLoggingTagName, the tag every helper in this module writes
                        // under, before the log is created.
                        MGlobal.xplmComLogging.RegisterName(MGlobal.pdmpLoggingTagName, MGlobal.pdmpLoggingTagName);
                        result = MGlobal.xplmComLogging.Create(logData);
                    }
                }
            }
            catch (Exception exception1)
            {
                ProjectData.SetProjectError(exception1);
                Exception ex = exception1;
                errorhandler(ref ex);
                ProjectData.ClearProjectError();
            }
            return result;
        }
    }
}
