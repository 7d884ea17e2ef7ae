/*
 * Writes XML-shaped diagnostic records to a log file. The constructor reads three settings from
 * the configuration properties of an IXPlmUtilities instance: an on/off switch, the file path and
 * a level limit. Every public logging method then follows the same path: it checks that logging is
 * on and that the call's level does not exceed the limit, builds a timestamp, fills one of the
 * format strings and hands the text to FileWrite on the shared utility object. Parameter lists,
 * including a document's, are serialized by their own toXMLString. resetLoggingProperties can
 * replace all three settings at any time after construction.
 */
using System;
using SolmeTro;
using CalroTec;
using System.Reflection;

namespace GarleVo.Helpers
{
    public class CPDMPLogging : IPDMPLogging
    {
        //FileLogging
        private IXPlmUtilities m_FenraTraUtil;
        private bool m_LogEnabled;
        /// <summary>
        /// Inclusive upper bound for writing: a call is written only when its level is less than or
        /// equal to this, so with 10, levels 0 to 10 pass and 11 is dropped.
        /// </summary>
        private int m_LogLevel;
        private string m_LogFile;

        public bool LogEnabled
        {
            get
            {
                return m_LogEnabled;
            }
        }

        // constant part of logging xml 
        private string m_xmlFormatStringStart = "<{0} date = \"{1}\" location = \"{2}\" loglevel = \"{3}\">\n";
        private string m_xmlFormatStringEnd = "</{0} date = \"{1}\" location = \"{2}\">\n";
        private string m_xmlFormatStringLog = "<log date = \"{0}\" >\n<msg>{1}</msg>\n</log>\n";
        private string m_xmlFormatStringLogDoc = "<log date = \"{0}\" >\n<msg>{1}</msg>\n<Parameterlist>\n{2}\n</Parameterlist></log>\n";
        private string m_xmlFormatStringLogParam = "<log date = \"{0}\" >\n<msg>{1}</msg>\n<Document>\n{2}\n</Document></log>\n";
        public CPDMPLogging()
        {
            // Runs before the three GetProperty lookups that follow, which read values from the
            // loaded configuration.
            m_FenraTraUtil = new CXPlmUtilities();
            m_FenraTraUtil.ReadXmlConfigurationFiles();
            bool enableLogging;
            // TryParse fails on a missing (null) or non-boolean value such as "yes", which leaves
            // logging off; "True" or "false" in any letter case parse.
            if (!Boolean.TryParse(m_FenraTraUtil.GetProperty("SolidWorksPCBEnableLogging"), out enableLogging))
            {
                enableLogging = false;
            }
            string logFile = m_FenraTraUtil.GetProperty("SolidWorksPCBLogFile");
            // Only null selects the default path; an empty property value is kept and passed on to
            // FileWrite unchanged.
            if (logFile == null)
            {
                logFile = System.IO.Path.Combine(Environment.ExpandEnvironmentVariables("TEMP"), "SolidWorksPCBConnector.log");
            }
            int logLevel;
            // A missing or non-numeric level, such as "high", falls back to 10.
            if (!Int32.TryParse(m_FenraTraUtil.GetProperty("SolidWorksPCBLogLevel"), out logLevel))
            {
                logLevel = 10;
            }

            m_LogEnabled = enableLogging;
            m_LogFile = logFile;
            m_LogLevel = logLevel;
        }
        private string getDateTimeString()
        {
            // When NoDateInLog is exactly "1", every record carries a fixed marker instead of the
            // time, so two runs produce identical log text. Any other value, or an unset variable,
            // gives local time to the millisecond.
            string envVar = Environment.GetEnvironmentVariable("NoDateInLog");

            if ((envVar != null) && (envVar == "1"))
            {
                return "NoDateInLog";
            }
            return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff");
        }

        public void log(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel, string LogMessage)
        {
            try
            {
                // Both conditions gate the write: with logging off, or with currentLogLevel 12
                // against a limit of 10, nothing is formatted or written. LogMessage goes into the
                // msg element as given.
                if (LogEnabled == true && currentLogLevel <= m_LogLevel)
                {
                    string sDateTime = getDateTimeString();
                    string xmlString = string.Format(m_xmlFormatStringLog, sDateTime, LogMessage); ;

                    m_FenraTraUtil.FileWrite(m_LogFile, xmlString);
                }
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Opens an element named after the method, which logEnd closes. For a matching pair, call
        /// both with the same level, because each checks its own level against the limit.
        /// </summary>
        public void logStart(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel)
        {
            try
            {
                if (LogEnabled == true && currentLogLevel <= m_LogLevel)
                {
                    string sDateTime = getDateTimeString();
                    // Location is the file path the assembly was loaded from; the level is written
                    // as text in the loglevel attribute.
                    string xmlString = string.Format(m_xmlFormatStringStart, aMethodBase.Name, sDateTime, aExecutingAssembly.Location, Convert.ToString(currentLogLevel));

                    m_FenraTraUtil.FileWrite(m_LogFile, xmlString);
                }
            }
            catch (Exception ex)
            {
                throw;
            }

        }

        public void logEnd(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel)
        {
            try
            {
                if (LogEnabled == true && currentLogLevel <= m_LogLevel)
                {
                    string sDateTime = getDateTimeString();
                    // Unlike logStart, the closing record carries no level.
                    string xmlString = string.Format(m_xmlFormatStringEnd, aMethodBase.Name, sDateTime, aExecutingAssembly.Location);

                    m_FenraTraUtil.FileWrite(m_LogFile, xmlString);
                }
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        public void log(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel, IXPlmDocument FenraTraDoc)
        {
            try
            {
                if (LogEnabled == true && currentLogLevel <= m_LogLevel)
                {
                    // A null document, or a document without a parameter list, writes nothing even
                    // when the level passes; the msg element is left empty.
                    if ((FenraTraDoc != null) && (FenraTraDoc.ParameterList != null))
                    {
                        string sDateTime = getDateTimeString();
                        string parameterXmlString = getParameterlistString(FenraTraDoc.ParameterList);
                        string xmlString = string.Format(m_xmlFormatStringLogDoc, sDateTime, "", parameterXmlString);

                        m_FenraTraUtil.FileWrite(m_LogFile, xmlString);
                    }
                }
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        public void log(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel, IParameterList FenraTraParam)
        {
            try
            {
                if (LogEnabled == true && currentLogLevel <= m_LogLevel)
                {
                    // A null parameter list writes nothing; the message slot is filled with an
                    // empty string.
                    if (FenraTraParam != null)
                    {
                        string sDateTime = getDateTimeString();
                        string parameterXmlString = getParameterlistString(FenraTraParam);
                        string xmlString = string.Format(m_xmlFormatStringLogParam, sDateTime, "", parameterXmlString);

                        m_FenraTraUtil.FileWrite(m_LogFile, xmlString);
                    }
                }
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Serialization is done entirely by the parameter list's own toXMLString, and any
        /// exception it throws propagates through the calling log method to its caller.
        /// </summary>
        private string getParameterlistString(IParameterList aParam)
        {
            try
            {
                return aParam.toXMLString();
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Builds one tab-indented line per field from each field's toString, so two fields A and B
        /// give "\tA\n\tB\n". A null or empty collection yields null rather than an empty string.
        /// </summary>
        private string getFieldCollectionString(IFieldCollection aFieldColl)
        {
            try
            {
                string buffer = null;
                if (aFieldColl != null)
                {
                    foreach (IField field in aFieldColl)
                    {
                        if (string.IsNullOrEmpty(buffer))
                        {
                            buffer = "\t" + field.toString() + "\n";
                        }
                        else
                        {
                            buffer += "\t" + field.toString() + "\n";
                        }
                    }
                }
                return buffer;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        public void log(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel, Exception ex)
        {
            try
            {
                if (LogEnabled == true && currentLogLevel <= m_LogLevel)
                {
                    if (ex != null)
                    {
                        string sDateTime = getDateTimeString();
                        // Only the exception's Message is recorded, after an EXCEPTION line; the
                        // stack trace and inner exceptions are not written. A null exception
                        // writes nothing.
                        string exceptionString = "EXCEPTION\n" + ex.Message;
                        string xmlString = string.Format(m_xmlFormatStringLog, sDateTime, exceptionString);

                        m_FenraTraUtil.FileWrite(m_LogFile, xmlString);
                    }
                }
            }
            catch (Exception e)
            {
                throw;
            }
        }

        /// <summary>
        /// Replaces all three settings at once for every later call. The values are taken as given,
        /// without the parsing or defaulting the constructor applies.
        /// </summary>
        public void resetLoggingProperties(bool LogEnabled, string LogFile, int LogLevel)
        {
            m_LogEnabled = LogEnabled;
            m_LogFile = LogFile;
            m_LogLevel = LogLevel;
        }

        public void log(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel, string LogMessage, IParameterList FenraTraParam)
        {
            try
            {
                if (LogEnabled == true && currentLogLevel <= m_LogLevel)
                {
                    if (FenraTraParam != null)
                    {
                        string sDateTime = getDateTimeString();
                        string parameterXmlString = getParameterlistString(FenraTraParam);
                        // Same as the parameter-list overload without a message, with LogMessage
                        // filling the msg element.
                        string xmlString = string.Format(m_xmlFormatStringLogParam, sDateTime, LogMessage, parameterXmlString);

                        m_FenraTraUtil.FileWrite(m_LogFile, xmlString);
                    }
                }
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        public void log(Assembly aExecutingAssembly, MethodBase aMethodBase, int currentLogLevel, string LogMessage, IXPlmDocument FenraTraDoc)
        {
            try
            {
                if (LogEnabled == true && currentLogLevel <= m_LogLevel)
                {
                    if ((FenraTraDoc != null) && (FenraTraDoc.ParameterList != null))
                    {
                        string sDateTime = getDateTimeString();
                        string parameterXmlString = getParameterlistString(FenraTraDoc.ParameterList);
                        // Same as the document overload without a message, with LogMessage filling
                        // the msg element.
                        string xmlString = string.Format(m_xmlFormatStringLogDoc, sDateTime, LogMessage, parameterXmlString);

                        m_FenraTraUtil.FileWrite(m_LogFile, xmlString);
                    }
                }
            }
            catch (Exception ex)
            {
                throw;
            }
        }
    }
}
