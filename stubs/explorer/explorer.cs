// Stand-in for Windows Explorer: prints what it was asked to show ("/select,<path>" selects a file in its folder,
// a plain path shows that folder) and whether that exists. Also appends the line to the file named by the
// environment variable EXPLORER_LOG, if set.
using System;
using System.IO;

namespace ExplorerStandIn
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string arg = string.Join(" ", args).Trim();
            bool select = arg.StartsWith("/select,", StringComparison.OrdinalIgnoreCase);
            string path = (select ? arg.Substring(8) : arg).Trim().Trim('"');
            string local = path.Replace('\\', Path.DirectorySeparatorChar);
            bool exists = File.Exists(local) || Directory.Exists(local);
            string line = select
                ? $"explorer: show folder {Path.GetDirectoryName(local)} with {Path.GetFileName(local)} selected{(exists ? "" : " (not found)")}"
                : $"explorer: show {(string.IsNullOrEmpty(local) ? "this computer" : local)}{(exists || local.Length == 0 ? "" : " (not found)")}";
            Console.WriteLine(line);
            string log = Environment.GetEnvironmentVariable("EXPLORER_LOG");
            if (!string.IsNullOrWhiteSpace(log)) File.AppendAllText(log, line + Environment.NewLine);
            return exists || local.Length == 0 ? 0 : 1;
        }
    }
}
