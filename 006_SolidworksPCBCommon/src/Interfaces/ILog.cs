/*
 * Logging contract with level-numbered and named-severity methods, each taking a message or an
 * exception, plus method entry and exit markers and an on/off switch.
 */
using System;

namespace SolidworksPCBCommon.Interfaces
{
    public interface ILog
    {
        bool LogEnabled { get; set; }
        void logMethodStart();
        void logMethodEnd();
        void log(int level, string message);
        void log(int level, Exception exception);
        void Debug(string message);
        void Debug(Exception exception);
        void Info(string message);
        void Warn(string message);
        void Error(string message);
        void Error(Exception exception);
        void Fatal(string message);
        void Fatal(Exception exception);
    }
}
