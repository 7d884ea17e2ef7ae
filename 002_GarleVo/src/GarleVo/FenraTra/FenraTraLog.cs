/*
 * Implements ILog by forwarding to a CPDMPLogging instance, tagging each entry with this assembly
 * and the method on whose behalf it is written. Every method first checks the implementation's
 * LogEnabled, so no stack trace is taken when logging is off. The ILog level methods map onto
 * numeric levels passed to log, and LogEnabled can be read but not set through this class.
 */
using System;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Diagnostics;
using SolidworksPCBCommon.Interfaces;
using GarleVo.Helpers;

namespace GarleVo.FenraTra
{
	[ComVisible(false)]
	public class FenraTraLog : ILog
	{
		private IPDMPLogging _logImplementation = new CPDMPLogging();

		public void logMethodStart()
		{
			if (_logImplementation.LogEnabled)
			{
				// Frame 0 is logMethodStart itself, so frame 1 is the method that called it, such
				// as CGarleVo.Invoke.
				var currentMethod = (new StackTrace()).GetFrame(1).GetMethod();
				_logImplementation.logStart(Assembly.GetExecutingAssembly(), currentMethod, 1);
			}
		}

		public void logMethodEnd()
		{
			if (_logImplementation.LogEnabled)
			{
				var currentMethod = (new StackTrace()).GetFrame(1).GetMethod();
				_logImplementation.logEnd(Assembly.GetExecutingAssembly(), currentMethod, 1);
			}
		}

        /// <summary>
        /// Each overload attributes the entry to the nearest method on the stack outside this
        /// class, so calls through the other wrappers in this class name the real caller.
        /// </summary>
        public void log(int level, string message)
        {
            if (_logImplementation.LogEnabled)
            {
                var currentMethod = CallingMethod();
                _logImplementation.log(Assembly.GetExecutingAssembly(), currentMethod, level, message);
            }
        }

        public void log(int level, Exception exception)
        {
            if (_logImplementation.LogEnabled)
            {
                var currentMethod = CallingMethod();
                _logImplementation.log(Assembly.GetExecutingAssembly(), currentMethod, level, exception);
            }
        }

        private static MethodBase CallingMethod()
        {
            // Frames run from innermost outwards; for Warn called from CGarleVo.Invoke the stack
            // is CallingMethod, log, Warn, Invoke, and the first frame outside this class is
            // Invoke.
            var frames = (new StackTrace()).GetFrames();
            foreach (var frame in frames)
            {
                var method = frame.GetMethod();
                if (method.DeclaringType != typeof(FenraTraLog))
                    return method;
            }
            // Reached only if every frame belongs to this class; the outermost frame is then used.
            return frames[frames.Length - 1].GetMethod();
        }

        //ILog
        public void Debug(string message)
        {
            log(80, message);
        }

        public void Info(string message)
        {
            log(1, message);
        }

        public void Warn(string message)
        {
            log(50, message);
        }

        public void Error(string message)
        {
            // Info, Error and Fatal all pass level 1, so these three are not told apart by the
            // level number.
            log(1, message);
        }

        public void Fatal(string message)
        {
            log(1, message);
        }

        public bool LogEnabled
        {
            get
            {
                return _logImplementation.LogEnabled;
            }

            set
            {              
                throw new NotSupportedException();
            }
        }

        public void Debug(Exception exception)
        {
            log(80, exception);
        }

        public void Error(Exception exception)
        {
            log(1, exception);
        }

        public void Fatal(Exception exception)
        {
            log(1, exception);
        }
    }
}
