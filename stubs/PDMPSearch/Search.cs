// Stand-in for the PDM vault's search tool (Search.exe): "/V:<vault>" names the vault to search in. It shows no window:
// it prints which vault it was opened on and appends that line to the file named by the environment variable SEARCH_LOG, if set.
using System;
using System.IO;
using System.Linq;

namespace PDMPSearchStandIn
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string vault = args.Where(a => a.StartsWith("/V:", StringComparison.OrdinalIgnoreCase)).Select(a => a.Substring(3)).FirstOrDefault() ?? "";
            string line = $"search tool: vault {(vault.Length > 0 ? vault : "(none)")}{(args.Any(a => a.Equals("/HP", StringComparison.OrdinalIgnoreCase)) ? ", home page" : "")}";
            Console.WriteLine(line);
            string log = Environment.GetEnvironmentVariable("SEARCH_LOG");
            if (!string.IsNullOrWhiteSpace(log)) File.AppendAllText(log, line + Environment.NewLine);
            return vault.Length > 0 ? 0 : 1;
        }
    }
}
