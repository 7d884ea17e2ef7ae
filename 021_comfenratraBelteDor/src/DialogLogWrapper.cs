/*
 * Appends timestamped log lines to a file and filters them by a numeric level. The IField
 * constructor takes the path from the field and reads the level and per-start file naming from its
 * attributes. It then creates the folder and checks that the file opens, and any exception leaves
 * Enabled false. Each Write method checks Enabled and its own threshold, tags the text with the
 * calling method's type and name, and passes it to WriteLogMessage, which reopens the file for
 * each line.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Security.AccessControl;
using System.Security.Principal;
using CalroTec;

namespace com.fenratra.BelteDor
{
    public class DialogLogWrapper
    {
        public bool Enabled { get; set; }

        /// <summary>
        /// The default of 1000 passes everything. Debug needs at least 300, info 100 and warning
        /// 10, and errors ignore the level. Example: Level 150 logs info, warning and error but not
        /// debug.
        /// </summary>
        public int Level { get; set; } = 1000;

        public string FilePath { get; set; }

        /// <summary>
        /// only for binding compatibility
        /// </summary>
        public DialogLogWrapper() 
        {
        }
        public DialogLogWrapper(IField logfile) 
        {
            FilePath = logfile?.StringValue;

            // A null field or a blank path turns logging off without touching the file system.
            if (string.IsNullOrWhiteSpace(FilePath))
            {
                Enabled = false;
                return;
            }

            try
            {
                // first check and create necessary directory
                if (!System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(FilePath)))
                {
                    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(FilePath));
                }

                // check to see if new log per start
                if (logfile.Attributes != null)
                {
                    Level = Convert.ToInt32(logfile.Attributes.getItemByName2("LogLevel"));
                    bool NewLogPerStart;
                    var isparsed = Boolean.TryParse(logfile.Attributes.getItemByName2("IncludeDate"), out NewLogPerStart);
                    // Only a value that parses as true (any case) in IncludeDate adds a local-time
                    // stamp. The whole path is kept, so a.log becomes a.log_<stamp>.log.
                    if (isparsed && NewLogPerStart)
                    {
                        string ext = System.IO.Path.GetExtension(FilePath);
                        FilePath = FilePath + "_" + DateTime.Now.ToString("yyyyMMddHHmmss") + ext;
                    }
                }

                // check if can write
                using (System.IO.StreamWriter sw = new System.IO.StreamWriter(FilePath, true))
                {
                    sw.Flush();
                    sw.Close();
                }

                // Reached only if creating the directory, reading the attributes and opening the
                // file for append all succeeded.
                Enabled = true;
            }
            catch (Exception)
            {
                Enabled = false;
            }
        }

        public void WriteDebug(string aLogMessage)
        {
            if (!Enabled)
                return;

            if (Level < 300)
                return;

            // Frame 0 is this method, so frame 1 is whoever called WriteDebug, and its declaring
            // type and name go into the line.
            MethodBase method = new StackTrace().GetFrame(1).GetMethod();
            WriteLogMessage(string.Format("DEBUG --> [{0}::{1}] - {2}", method.ReflectedType.Name, method.Name, aLogMessage));
        }

        public void WriteInfo(string aLogMessage)
        {
            if (!Enabled)
                return;

            if (Level < 100)
                return;

            MethodBase method = new StackTrace().GetFrame(1).GetMethod();
            WriteLogMessage(string.Format("INFO --> [{0}::{1}] - {2}", method.ReflectedType.Name, method.Name, aLogMessage));
        }

        public void WriteWarning(string aLogMessage)
        {
            if (!Enabled)
                return;

            if (Level < 10)
                return;

            MethodBase method = new StackTrace().GetFrame(1).GetMethod();
            WriteLogMessage(string.Format("WARNING --> [{0}::{1}] - {2}", method.ReflectedType.Name, method.Name, aLogMessage));
        }

        /// <summary>
        /// Errors skip the level check and are written whenever Enabled is true.
        /// </summary>
        public void WriteError(string aLogMessage)
        {
            if (!Enabled)
                return;

           MethodBase method = new StackTrace().GetFrame(1).GetMethod();
           WriteLogMessage(string.Format("ERROR --> [{0}::{1}] - {2}", method.ReflectedType.Name, method.Name, aLogMessage));
        }

        private void WriteLogMessage(string aLogMessage)
        {
            // Any exception from opening or writing is swallowed, so a failed log write never
            // reaches the caller.
            try {
                if (!Enabled)
                    return;

                using (System.IO.StreamWriter sw = new System.IO.StreamWriter(FilePath, true))
                {
                    // The line's time is UTC in invariant culture, unlike the local time used in
                    // the file name.
                    sw.WriteLine(string.Format("{0}: {1}", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture), aLogMessage));
                    sw.Flush();
                    sw.Close();
                }
            }
            catch (Exception) 
            {
            }
        }
    }
}
