/*
 * Exercises each function module of CGarleVo by building a request with
 * CUtilities.InitConnectorMethodCall, passing it to Invoke and reading back the returned
 * document's fields and structures, often converted with XplmObjectsConverter. Every test gets a
 * fresh PcbEnv, whose copied sample project is already opened and focused, and a new CGarleVo, and
 * Dispose deletes the copy again. The pcb collection keeps these tests from running in parallel
 * with the other classes that set the same global workspace.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using CalroTec;
using GarleVo;
using GarleVo.FenraTra;
using GarleVo.SWPCB;
using Xunit;

namespace DortaNia.Tests
{
    /// <summary>002's function modules, called through CGarleVo.Invoke with requests built as 004 builds them (XPlmHeader).</summary>
    [Collection("pcb")]
    public class GarleVoTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each fact, so every test starts from an untouched copy
        /// and no test sees files another one changed.
        /// </summary>
        readonly PcbEnv env = new PcbEnv();
        readonly CGarleVo pcb = new CGarleVo();
        public void Dispose() => env.Dispose();

        /// <summary>
        /// The params alternate field name and value, as the calls below pass them:
        /// Invoke("GetProjectByPath", "ProjectFilePath", path) sends the single field
        /// ProjectFilePath=path.
        /// </summary>
        IXPlmDocument Invoke(string module, params string[] fields) => pcb.Invoke(CUtilities.InitConnectorMethodCall(module, fields));

        [Fact]
        public void GetActiveProject_gives_the_focused_project()
        {
            // With no fields the module returns the project PcbEnv focused; the sample carries
            // Revision A and exactly one variant, Lite.
            Project p = Invoke("GetActiveProject").ConvertToProject();
            Assert.Equal(env.ProjectFile, p.Location);
            Assert.Equal("A", p.CadProperties["Revision"]);
            Assert.Equal("Lite", p.Variants.Single().Id);
        }

        [Fact]
        public void GetProjectByPath_finds_the_open_project()
        {
            Project p = Invoke("GetProjectByPath", "ProjectFilePath", env.ProjectFile).ConvertToProject();
            Assert.Equal("Board.PrjPcb", p.Name);
            Assert.Equal(Path.Combine(env.ProjectDir, "Project Outputs for Board"), p.OutputPath);
        }

        [Fact]
        public void OpenProject_opens_focuses_and_resets_the_vault_guid()
        {
            // A second copy is opened rather than ProjectFile, so the test shows that the module
            // opens a new project and moves focus to it instead of returning the one already open.
            string copy = Path.Combine(env.Root, "Copy");
            PcbEnv.Copy(env.ProjectDir, copy);
            string prj = Path.Combine(copy, "Board.PrjPcb");
            Project p = Invoke("OpenProject", "ProjectFilePath", prj, "ProjectResetGUID", "True").ConvertToProject();
            Assert.Equal(prj, p.Location);
            Assert.Equal(prj, env.Workspace.DM_FocusedProject().DM_ProjectFullPath());
            // ProjectResetGUID=True must leave the ManagedProjectGUID key in the saved .PrjPcb
            // with an empty value.
            Assert.Contains(File.ReadAllLines(prj), l => l.Trim() == "ManagedProjectGUID=");
        }

        [Fact]
        public void GetProjectFiles_lists_the_documents()
        {
            // The field is named ProjectDirectory yet carries the project file path; only file
            // names are compared, and Assert.Equal on sequences also checks the order the module
            // returns them in.
            var files = Invoke("GetProjectFiles", "ProjectDirectory", env.ProjectFile).ParameterList.FieldCollection.Cast<IField>().Select(f => Path.GetFileName(f.StringValue));
            Assert.Equal(new[] { "Sheet1.SchDoc", "Sheet2.SchDoc", "Board.PcbDoc" }, files);
        }

        [Fact]
        public void BackupProject_zips_the_project_folder_without_history()
        {
            // A History folder holding a schematic is made first, so the archive can be shown to
            // leave its content out.
            Directory.CreateDirectory(Path.Combine(env.ProjectDir, "History"));
            File.WriteAllText(Path.Combine(env.ProjectDir, "History", "old.SchDoc"), "old");
            string zip = Path.Combine(env.Root, "Board.pcbzip");
            var doc = Invoke("BackupProject", "ProjectFilePath", env.ProjectFile, "TargetPath", zip);
            // getItemByName2 returns the field's value; the module reports the archive path it
            // wrote under ProjectArchive.
            Assert.Equal(zip, doc.ParameterList.FieldCollection.getItemByName2("ProjectArchive"));
            using (var a = ZipFile.OpenRead(zip))
            {
                Assert.Contains(a.Entries, e => e.FullName == "Board.PrjPcb");
                // Board.GTL is matched by Name, not FullName, so it passes at any folder depth
                // inside the archive.
                Assert.Contains(a.Entries, e => e.Name == "Board.GTL");
                Assert.DoesNotContain(a.Entries, e => e.Name == "old.SchDoc");
            }
        }

        [Fact]
        public void GetOutputs_gives_the_configured_outputs_of_the_project()
        {
            var doc = Invoke("GetOutputs", "ProjectFilePath", env.ProjectFile);
            // The sample configures no outputs: the collection must exist but be empty, not null.
            Assert.NotNull(doc.ParameterList.StructureCollection);
            Assert.Equal(0, doc.ParameterList.StructureCollection.Count);
        }

        [Fact]
        public void GenerateOutput_returns_the_folder_of_a_pregenerated_output()
        {
            string folder = Path.Combine(env.ProjectDir, "Project Outputs for Board", "Gerber");
            // The Gerber folder already exists in the sample, and the module hands that folder
            // back under ModelFullName in place of the g.zip path it was sent.
            var doc = Invoke("GenerateOutput", "OutputerName", "Gerber", "ProjectFilePath", env.ProjectFile, "ModelFullName", Path.Combine(env.Root, "g.zip"), "OutputFolderName", folder);
            Assert.Equal(folder, doc.ParameterList.FieldCollection.getItemByName2("ModelFullName"));
        }

        [Fact]
        public void GenerateOutputs_archives_outputs_skips_the_header_and_returns_the_missing_ones()
        {
            // InitConnectorMethodCall already puts XPlmHeader at index 1 of the structure
            // collection, so the two outputs follow it and the module has to skip the header when
            // reading outputs.
            var call = CUtilities.InitConnectorMethodCall("GenerateOutputs", "ProjectFilePath", env.ProjectFile);
            var gerber = new Output(Outputs.GetOutputByName("Gerber")) { OutputFolder = Path.Combine(env.ProjectDir, "Project Outputs for Board", "Gerber"), CadPath = Path.Combine(env.Root, "tmp", "Board_Gerber.zip") };
            var drill = new Output(Outputs.GetOutputByName("NC Drill")) { OutputFolder = Path.Combine(env.ProjectDir, "Project Outputs for Board", "NC Drill"), CadPath = Path.Combine(env.Root, "tmp", "Board_NC Drill.zip") };
            call.ParameterList.StructureCollection.Add(XplmObjectsConverter.ConvertOutput(gerber));
            call.ParameterList.StructureCollection.Add(XplmObjectsConverter.ConvertOutput(drill));
            var missing = pcb.Invoke(call).ParameterList.StructureCollection.Cast<IStructure>().Select(XplmObjectsConverter.ConvertToOutput).ToList();
            Assert.Equal("NC Drill", missing.Single().OutputerName);
            // Only NC Drill comes back as missing, while Gerber's folder is zipped to its CadPath
            // with entries named relative to that folder, here the single Board.GTL.
            using (var a = ZipFile.OpenRead(gerber.CadPath)) Assert.Equal("Board.GTL", a.Entries.Single().FullName);
        }

        [Fact]
        public void GetVariants_gives_the_project_variants()
        {
            var v = Invoke("GetVariants", "ProjectFilePath", env.ProjectFile).ParameterList.StructureCollection.Cast<IStructure>().Select(XplmObjectsConverter.ConvertToVariant);
            Assert.Equal(new[] { "Lite" }, v.Select(x => x.Id));
        }

        [Fact]
        public void GetProjectBom_gives_every_component_with_its_parameters()
        {
            var bom = Invoke("GetProjectBom", "ProjectFilePath", env.ProjectFile).ParameterList.StructureCollection.Cast<IStructure>().Select(XplmObjectsConverter.ConvertToComponent).ToList();
            // Six components, counting the mechanical MH1; each keeps its CAD parameters such as
            // PartNumber and REF_DES_PHYSICAL, and R1 appears once in the BOM.
            Assert.Equal(6, bom.Count);
            var r1 = bom.Single(c => c.ComponentId == "R1ID");
            Assert.Equal("RC0603-10K", r1.CadProperties["PartNumber"]);
            Assert.Equal("R1", r1.CadProperties["REF_DES_PHYSICAL"]);
            Assert.Equal("Mechanical", bom.Single(c => c.ComponentId == "MH1ID").CadProperties["ComponentType"]);
            Assert.Equal(1, r1.QuantityInBom);
        }

        [Fact]
        public void GetVariantBom_drops_not_fitted_parts_and_keeps_the_variant_alternative()
        {
            // Structure names are component ids in BOM order: for Lite the not-fitted part is
            // absent and U1 appears as U1ID@Lite, its variant alternative.
            var bom = Invoke("GetVariantBom", "ProjectFilePath", env.ProjectFile, "Variant", "Lite").ParameterList.StructureCollection.Cast<IStructure>().Select(s => s.Name);
            Assert.Equal(new[] { "R1ID", "C1ID", "U1ID@Lite", "MH1ID" }, bom);
        }

        [Fact]
        public void SetProjectProperties_sets_and_adds_parameters_and_saves_the_project()
        {
            var call = CUtilities.InitConnectorMethodCall("SetProjectProperties", "ProjectFilePath", env.ProjectFile);
            IStructure s = new CStructure { Name = "CadProperties", FieldCollection = new CFieldCollection() };
            // Field names use the {PROJECT.Property:Name} rule form; Revision exists in the sample
            // and is overwritten, Checker is new and has to be added.
            s.FieldCollection.AddField("{PROJECT.Property:Revision}", "B");
            s.FieldCollection.AddField("{PROJECT.Property:Checker}", "K. Lee");
            call.ParameterList.StructureCollection.Add(s);
            pcb.Invoke(call);
            var lines = File.ReadAllLines(env.ProjectFile).Select(l => l.Trim()).ToList();
            Assert.Equal("Value=B", lines[lines.IndexOf("Name=Revision") + 1]);
            Assert.Equal("Value=K. Lee", lines[lines.IndexOf("Name=Checker") + 1]);
        }

        [Fact]
        public void The_header_is_XPlmHeader_and_an_unknown_function_is_reported()
        {
            // Assert.Throws requires the exact type Exception, not a subclass, and the message
            // must name the module that was asked for.
            Assert.Equal(SolidworksPCBCommon.GlobalConst.XPlmHeaderName, CUtilities.InitConnectorMethodCall("x").ParameterList.StructureCollection[1].Name);
            var e = Assert.Throws<Exception>(() => Invoke("NoSuchFunction"));
            Assert.Contains("NoSuchFunction", e.Message);
        }
    }
}
