/*
 * Gives each test its own copy of the sample project under a unique temp folder, opens it in a new
 * workspace installed as the global one with a new client, and deletes the folder on Dispose.
 * Because workspace and client are process globals, the pcb collection turns off parallel runs for
 * the classes that use them.
 */
using System;
using System.IO;
using Xunit;

namespace DortaNia.Tests
{
    [CollectionDefinition("pcb", DisableParallelization = true)]
    public class PcbCollection { }

    /// <summary>A copy of the sample PCB project (stubs/DXP/Sample) in a temp folder, opened and focused in a new DXP workspace.</summary>
    public sealed class PcbEnv : IDisposable
    {
        public readonly string Root, ProjectDir, ProjectFile;
        public readonly EDP.Workspace Workspace = new EDP.Workspace();

        public PcbEnv()
        {
            // The N format has no hyphens, so the root is dortania- followed by 8 hex digits.
            Root = Path.Combine(Path.GetTempPath(), "dortania-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            ProjectDir = Path.Combine(Root, "Board");
            Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample"), ProjectDir);
            ProjectFile = Path.Combine(ProjectDir, "Board.PrjPcb");
            DXP.GlobalVars.DXPWorkSpace = Workspace;
            DXP.GlobalVars.Client = new DXP.Client();
            Workspace.DM_OpenProject(ProjectFile, true);
        }

        public static void Copy(string from, string to)
        {
            Directory.CreateDirectory(to);
            foreach (var f in Directory.GetFiles(from, "*", SearchOption.AllDirectories))
            {
                // from must not end in a separator, since the +1 skips the one after it:
                // from=/a/Sample and f=/a/Sample/x/y.txt give x/y.txt.
                string target = Path.Combine(to, f.Substring(from.Length + 1));
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(f, target, true);
            }
        }

        public void Dispose()
        {
            try
            {
                // Read-only files are reset first so the delete can remove them; an IOException
                // only leaves the folder behind.
                foreach (var f in Directory.GetFiles(Root, "*", SearchOption.AllDirectories)) File.SetAttributes(f, FileAttributes.Normal);
                Directory.Delete(Root, true);
            }
            catch (IOException) { }
        }
    }
}
