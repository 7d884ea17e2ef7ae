/*
 * Exception helpers: one follows InnerException links down to the innermost exception, the other
 * renders an exception's text with file paths cut down to bare file names.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace SolidworksPCBCommon.Helpers
{
    public static class ExceptionsHelper
    {
        /// <summary>
        /// Returns null for a null argument. Recursion depth equals the length of the
        /// inner-exception chain.
        /// </summary>
        public static Exception getRootException(this Exception ex)
        {
            Exception result = null;
            if (ex != null)
            {
                if (ex.InnerException != null)
                {
                    result = getRootException(ex.InnerException);
                }
                else
                {
                    result = ex;
                }
            }
            return result;
        }

        //Hide file names from exception
        public static string FormatExceptionToString(Exception ex)
        {
            try
            {
                var res = new StringBuilder();
                // Splitting on '\r' and '\n' separately leaves empty entries between them. Lines
                // are appended with no separator, so the result is a single line.
                var lines = ex.ToString().Split(Environment.NewLine.ToCharArray());
                var pattern = @"((?:[a-zA-Z]\:){0,1}(?:[\\/][\w.]+){1,})";
                foreach (var _l in lines)
                {
                    var l = _l;
                    var m = Regex.Match(l, pattern, RegexOptions.IgnoreCase);
                    if (m.Success)
                    {
                        string fileName = "";
                        try
                        {
                            fileName = Path.GetFileName(m.Value);
                        }
                        catch (Exception)
                        {
                            //ignoring exception because in case of error we just return the whole statement that contains file path
                        }
                        l = l.Replace(m.Value, fileName);
                    }
                    res.Append(l);
                }
                return res.ToString();
            }
            catch (Exception exc)
            {
                // Any failure while formatting yields that failure's message instead.
                return exc.Message;
            }

        }
    }
}
