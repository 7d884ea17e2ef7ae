// Stand-in for NX's command-line tool ug_inspect, for "ug_inspect -extref <part>" as 014 (CNXWaveHandler) runs it.
// Reads the part in the plain model file form (stubs/ModelFile/ModelFile.cs) and prints its external references:
// a "WaveLink: <file>" line of the part is a WAVE link (path relative to the part's folder or absolute).
// The tool prints a link's folder in the path form of the machine it runs on.
using System;
using System.IO;
using System.Linq;
using XPlmStubs;

namespace XPlmStubs.NX
{
    public static class UgInspect
    {
        public static int Main(string[] args)
        {
            int i = Array.IndexOf(args, "-extref");
            if (i < 0 || i + 1 >= args.Length) { Console.Error.WriteLine("usage: ug_inspect -extref <part>"); return 2; }
            string part = args[i + 1].Trim('"');
            if (!File.Exists(part)) { Console.Error.WriteLine("Cannot open part " + part); return 1; }
            ModelFile model = ModelFile.Load(part);
            var links = model.Entries("WaveLink").Select(model.ResolvePath).ToList();
            Console.WriteLine("Inspecting " + Path.GetFileName(part));
            if (links.Count == 0) { Console.WriteLine("No external references"); return 0; }
            Console.WriteLine("Part has WAVE data");
            Console.WriteLine("Partition ID: 1");
            foreach (string link in links)
            {
                Console.WriteLine("  Filename: " + Path.GetFileName(link));
                Console.WriteLine("  UserString: " + Path.GetDirectoryName(link));
            }
            return 0;
        }
    }
}
