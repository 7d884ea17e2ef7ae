/*
 * Runs each job macro end to end against a new vault under the temp root and the copied sample
 * project, then checks the vault files, their state as CGlobal.xplmSwPdm reports it, the
 * metadata.xml written beside the project and which project the workspace focuses. JobTestsBase
 * sets the shared static state every job needs: the PDMPVaultRoot variable, the script engine, the
 * UI provider and a configuration written between two disconnects. Most tests run Save first
 * because the later jobs work on the archive it checks in. Dispose disconnects, deletes the
 * read-only view folders left under the temp folder and removes the environment.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading;
using CalroTec;
using GarleVo.SWPCB;
using SolidworksPCBCommon.Helpers;
using SolmeTro;
using Xunit;

namespace DortaNia.Tests
{
    /// <summary>
    /// A copy of the sample project and a new vault (stubs/PDMPConnector) that holds the default configuration (written as SwpcbAdmin
    /// writes it); macros run as the framework runs them (CXPlmUtilities.RunMacro -> CScriptEngine.RunMacro). Messages go through
    /// 006's WinMsgUserInteractionProvider in its non-interactive mode.
    /// </summary>
    public abstract class JobTestsBase : IDisposable
    {
        protected readonly PcbEnv env = new PcbEnv();
        /// <summary>
        /// vaultRoot is exported as PDMPVaultRoot; vaultDir is the PDMPVault folder inside it,
        /// where archives, outputs and library parts land.
        /// </summary>
        protected readonly string vaultRoot, vaultDir;

        protected JobTestsBase()
        {
            vaultRoot = Path.Combine(env.Root, "Vaults");
            vaultDir = Path.Combine(vaultRoot, "PDMPVault");
            Environment.SetEnvironmentVariable("PDMPVaultRoot", vaultRoot);
            // The instance is discarded, so only what its constructor does matters here.
            new CScriptEngine();
            CGlobal.UiProvider = new WinMsgUserInteractionProvider(CGlobal.ResourceProvider, false);
            // Disconnecting on both sides of WriteConfiguration keeps any connection held from an
            // earlier test out of the first job of this one.
            IntegrationLogic.disconnect();
            string config = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "xml", "swpcb-swpdm.config");
            // WriteConfiguration reports failure through its return value, and its message becomes
            // the assert text.
            Assert.True(SwpcbAdmin.Program.WriteConfiguration(config, null, out string message), message);
            IntegrationLogic.disconnect();
        }

        public void Dispose()
        {
            IntegrationLogic.disconnect();
            // the read-only views that getversion/open unpacked under %TEMP%\SWPCB-SWPDM
            foreach (var p in env.Workspace.Projects.Where(p => p.FullPath.StartsWith(SolidworksPCBCommon.GlobalConst.GET_TMP_FOLDER())))
            {
                string dir = Path.GetDirectoryName(p.FullPath);
                // The views are unpacked read-only, and Directory.Delete fails on read-only files,
                // so attributes are reset before deleting.
                foreach (var f in Directory.GetFiles(dir, "*", SearchOption.AllDirectories)) File.SetAttributes(f, FileAttributes.Normal);
                Directory.Delete(dir, true);
            }
            env.Dispose();
        }

        protected static void Run(string macro)
        {
            IParameterList pIn = null, pOut = null;
            // RunMacro takes both parameter lists by ref; both start null, so the job receives no
            // input parameters.
            new CXPlmUtilitiesClass().RunMacro("DortaNia.CScriptEngine", macro, ref pIn, ref pOut);
        }

        /// <summary>
        /// For example InVault("Library", "MCU-100.swpcb.cvd") gives
        /// vaultDir/Library/MCU-100.swpcb.cvd.
        /// </summary>
        protected string InVault(params string[] parts) => Path.Combine(new[] { vaultDir }.Concat(parts).ToArray());

        protected static ProjectFile State(string path)
        {
            var f = new ProjectFile { PlmPath = path };
            // The state fields (reservation, version, vault id) are filled in on the object passed
            // in, which is then returned.
            CGlobal.xplmSwPdm.GetFileStateFromPdm(f);
            return f;
        }

        protected string Focused => env.Workspace.DM_FocusedProject().DM_ProjectFullPath();
    }

    /// <summary>One test per job of 004, run through CScriptEngine.RunMacro.</summary>
    [Collection("pcb")]
    public class JobTests : JobTestsBase
    {
        [Fact]
        public void Save_checks_the_project_into_the_vault()
        {
            Run("Save");
            string archive = InVault("Projects", "Board", "Board.pcbzip");
            using (var zip = ZipFile.OpenRead(archive))
            {
                Assert.Contains(zip.Entries, e => e.FullName == "Board.PrjPcb");
                Assert.Contains(zip.Entries, e => e.FullName == "metadata.xml");
            }
            var a = State(archive);
            Assert.False(a.ReservedInPlm);
            // A first check-in must be version 1 and left unreserved.
            Assert.Equal("1", a.PlmVersion);
            // The board, both BOMs and the two outputs each land as their own version-1 file
            // beside the archive, outputs under Outputs.
            foreach (string f in new[] { "Board.pcbbrd.cvd", "Board_BOM.pcbbom.cvd", "Board_Lite_BOM.pcbbom.cvd", Path.Combine("Outputs", "Board_Gerber.zip"), Path.Combine("Outputs", "Board_Project Pdf.pdf") })
                Assert.Equal("1", State(InVault("Projects", "Board", f)).PlmVersion);
            // One library file per part number, plus unassigned_part for a component whose name
            // rule yields nothing.
            foreach (string part in new[] { "RC0603-10K", "RC0603-22K", "CC0603-100N", "MCU-100", "MCU-50", "unassigned_part" })
                Assert.True(File.Exists(InVault("Library", part + ".swpcb.cvd")), part);
            using (var zip = ZipFile.OpenRead(InVault("Projects", "Board", "Outputs", "Board_Gerber.zip"))) Assert.Equal("Board.GTL", zip.Entries.Single().FullName);
            var folder = CGlobal.xplmSwPdm.GetFolderDetails("", InVault("Projects", "Board"));
            Assert.Equal("A", folder.PlmProperties["Revision"]);
            var meta = new SolidworksPCBCommon.Metadata();
            meta.Load(Path.Combine(env.ProjectDir, "metadata.xml"));
            // metadata.xml beside the project records the archive's vault id and the vault name,
            // and the project file gains a VaultPath parameter.
            Assert.Equal(a.PlmId, meta.GetValue("projectarchive", "PdmFileId"));
            Assert.Equal("PDMPVault", meta.GetValue("General", "Vault"));
            Assert.Contains(File.ReadAllLines(env.ProjectFile), l => l.Trim() == "Name=VaultPath");
        }

        [Fact]
        public void Checkout_then_undocheckout_locks_and_unlocks_the_archive()
        {
            Run("Save");
            string archive = InVault("Projects", "Board", "Board.pcbzip");
            // checkout reserves the archive and undocheckout releases it, both seen through State.
            Run("checkout");
            Assert.True(State(archive).ReservedInPlm);
            Run("undocheckout");
            Assert.False(State(archive).ReservedInPlm);
        }

        [Fact]
        public void Getversion_opens_the_chosen_version_read_only()
        {
            Run("Save");
            Run("getversion");
            // getversion unpacks version 1 as View_v1_<project> and focuses it; its files are
            // read-only.
            Assert.Equal("View_v1_Board.PrjPcb", Path.GetFileName(Focused));
            Assert.True(new FileInfo(Path.Combine(Path.GetDirectoryName(Focused), "Sheet1.SchDoc")).IsReadOnly);
        }

        [Fact]
        public void Getlatestversion_opens_the_latest_version_read_only()
        {
            Run("Save");
            Run("getlatestversion");
            // The latest version opens as View_<project> with no version number, and its metadata
            // marks the view Readonly.
            Assert.Equal("View_Board.PrjPcb", Path.GetFileName(Focused));
            var meta = new SolidworksPCBCommon.Metadata();
            meta.Load(Path.Combine(Path.GetDirectoryName(Focused), "metadata.xml"));
            Assert.Equal("True", meta.GetValue("project", "Readonly"));
            // The vault folder read from the archive's metadata is written back with the view's.
            Assert.Equal(Path.Combine("Projects", "Board"), meta.GetValue("project", "PdmFolderPath"));
        }

        [Fact]
        public void Open_unpacks_the_browsed_archive_and_opens_it()
        {
            Run("Save");
            Run("open");
            Assert.Equal("View_Board.PrjPcb", Path.GetFileName(Focused));
            // The view file is View_Board.PrjPcb while its folder path holds View_v1_Board, the
            // version that was unpacked.
            Assert.Contains("View_v1_Board", Focused);
        }

        [Fact]
        public void Open_unpacks_the_archive_the_user_picks()
        {
            Run("Save");
            // A second archive is added through the connector's addFiles so the browse step has
            // more than one to choose from, and PDMP_BROWSE_FILE names Board's.
            string board = InVault("Projects", "Board", "Board.pcbzip"), other = InVault("Projects", "Other", "Other.pcbzip");
            Directory.CreateDirectory(Path.GetDirectoryName(other));
            File.Copy(board, other);
            var add = new CParameterListClass();
            add.StructureCollection.Add(new CStructureClass { Name = "XPlmHeader" });
            add.getStructure("XPlmHeader").FieldCollection.AddField("functionmodule", "addFiles");
            add.FieldCollection.AddField("ModelFullName", other);
            new PDMPConnector.CPDMPConnector().InvokeMethod(add);
            Environment.SetEnvironmentVariable("PDMP_BROWSE_FILE", board);
            try { Run("open"); }
            finally { Environment.SetEnvironmentVariable("PDMP_BROWSE_FILE", null); }
            Assert.Contains("View_v1_Board", Focused);
        }

        [Fact]
        public void Show_starts_explorer_on_the_archive()
        {
            string bin = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar);
            // The test output folder goes first on PATH so the explorer program found there is the
            // one the show job starts; that program appends its line to EXPLORER_LOG.
            Environment.SetEnvironmentVariable("PATH", bin + Path.PathSeparator + Environment.GetEnvironmentVariable("PATH"));
            string log = Path.Combine(env.Root, "explorer.log");
            Environment.SetEnvironmentVariable("EXPLORER_LOG", log);
            Run("Save");
            Run("show");
            // The started program can finish after the job returns, so the log is polled for up to
            // 20 seconds, 200 times 100 ms.
            for (int i = 0; i < 200 && !File.Exists(log); i++) Thread.Sleep(100);
            Assert.Contains("with Board.pcbzip selected", File.ReadAllText(log));
        }

        [Fact]
        public void Search_starts_the_search_tool_and_ShowCard_reaches_the_vault()
        {
            string log = Path.Combine(env.Root, "search.log");
            Environment.SetEnvironmentVariable("SEARCH_LOG", log);
            Run("search");
            for (int i = 0; i < 200 && !File.Exists(log); i++) Thread.Sleep(100);
            // search must report vault PDMPVault in SEARCH_LOG; ShowCard after Save must leave
            // CGlobal.LocalVaultDir at the vault folder.
            Assert.Contains("search tool: vault PDMPVault", File.ReadAllText(log));
            Run("Save");
            Run("ShowCard");
            Assert.Equal(vaultDir, CGlobal.LocalVaultDir);
        }

        [Fact]
        public void Checkout_of_a_project_never_saved_stops_with_a_message()
        {
            // Without an earlier Save there is nothing to check out, so neither an archive nor
            // metadata.xml may appear.
            Run("checkout");
            Assert.False(File.Exists(InVault("Projects", "Board", "Board.pcbzip")));
            Assert.False(File.Exists(Path.Combine(env.ProjectDir, "metadata.xml")));
        }

        [Fact]
        public void The_plugin_command_runs_a_macro_of_the_script_engine()
        {
            evtetec.Helpers.CAddinGlobal.Init(false);
            var module = (DXP.ServerModule)new CSharpPlugin.PluginFactory().InvokePluginFactory(DXP.GlobalVars.Client);
            string p = "se=DortaNia.CScriptEngine imod=Save";
            // The command gets its script engine and module as se= and imod= pairs in one string,
            // and Save through it must produce the same archive as Run("Save").
            Assert.True(module.CommandLauncher.LaunchCommand("ExecuteXplmModule", null, ref p));
            Assert.True(File.Exists(InVault("Projects", "Board", "Board.pcbzip")));
        }
    }
}
