/*
 * Expands %NAME% environment variables in a path, then replaces the %ExeDir% placeholder with the
 * directory of the entry assembly, or of this assembly when there is no entry assembly.
 */
using System;
using System.IO;
using System.Reflection;

namespace SolidworksPCBCommon.Helpers
{
    public class PathHelper
    {
        public static string ResolveEnvVariables(string input)
        {
            var s = Environment.ExpandEnvironmentVariables(input);
            // ExpandEnvironmentVariables leaves %ExeDir% untouched unless an environment variable
            // of that name exists.
            return ExpandExeDirectory(s);
        }

        public static readonly string DIR_EXE_KEY = "%ExeDir%";
        public static string ExpandExeDirectory(string directoryPath)
        {
            // Detection ignores case but Replace does not. Only the exact, all-upper and all-lower
            // spellings are replaced, e.g. "%EXEDIR%\cfg" becomes "<dir>\cfg".
            if (directoryPath.IndexOf(DIR_EXE_KEY, StringComparison.OrdinalIgnoreCase) >= 0)
            {
                try
                {
                    // Assembly.GetExecutingAssembly() in VSTO causes some unexplained exceptions. Use EntryAssembly if possible instead
                    var assembly = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
                    // CodeBase is a file URI, and Uri.LocalPath turns it into an ordinary
                    // file-system path.
                    var dir = new Uri(Path.GetDirectoryName(assembly.CodeBase)).LocalPath;
                    directoryPath = directoryPath.Replace(DIR_EXE_KEY, dir);
                    directoryPath = directoryPath.Replace(DIR_EXE_KEY.ToUpperInvariant(), dir); 
                    directoryPath = directoryPath.Replace(DIR_EXE_KEY.ToLowerInvariant(), dir); 
                }
                catch (Exception)
                {
                    // The fallback replaces only the exact spelling with ".", which resolves
                    // against the working directory.
                    directoryPath = directoryPath.Replace(DIR_EXE_KEY, "."); //set current dir if something went wrong
                }
            }

            return directoryPath;
        }
    }
}
