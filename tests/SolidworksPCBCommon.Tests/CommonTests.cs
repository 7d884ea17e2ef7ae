/*
 * Tests the SolidworksPCBCommon library. It covers rule templates such as {PROJECT.DisplayName},
 * the direction of property mappings, the config manager and validator over file and resource
 * providers, and the per-user vault config under a redirected AppData. It also covers the
 * metadata, zip and INI helpers. Classes that touch disk create a TempDir in their constructor and
 * delete it in Dispose; since xUnit builds one instance per test, every test gets its own
 * directory.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using SolidworksPCBCommon;
using SolidworksPCBCommon.Configs;
using SolidworksPCBCommon.Configs.Providers;
using SolidworksPCBCommon.Configs.Sections;
using SolidworksPCBCommon.Helpers;
using SolidworksPCBCommon.Rules;
using Xunit;

// The config manager keeps its state in statics.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SolidworksPCBCommon.Tests
{
    /// <summary>A design object of the tests: a project registered under PROJECT in its own rule context.</summary>
    public class TestProject : BaseIntegrationObject
    {
        public string DisplayName { get; set; }
        /// <summary>
        /// Each project registers itself in its own rule context under RULE_PROJECT, which lets
        /// {PROJECT.…} placeholders resolve to this object.
        /// </summary>
        public TestProject() { ruleContext[RuleEvaluator.RULE_PROJECT] = this; }
    }

    /// <summary>
    /// Creates a uniquely named folder under the system temp path on construction. Dispose deletes
    /// it with all its contents and ignores an IOException, so a file still in use leaves the
    /// folder behind instead of failing the test.
    /// </summary>
    public class TempDir : IDisposable
    {
        public readonly string Path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "swpcb-tests-" + Guid.NewGuid().ToString("N"));
        public TempDir() { Directory.CreateDirectory(Path); }
        public void Dispose() { try { Directory.Delete(Path, true); } catch (IOException) { } }
    }

    public class RuleTests
    {
        [Fact]
        public void EvaluateRule_ExpandsObjectFieldsAndPlainValues()
        {
            var project = new TestProject { DisplayName = "Board42" };
            project.GetRuleContext()["OUTPUT"] = "Gerber";
            // {PROJECT.DisplayName} reads the property of the project object, and {OUTPUT} is a
            // plain context value inserted as it stands: Board42 + _ + Gerber + .zip.
            Assert.Equal("Board42_Gerber.zip", RuleEvaluator.EvaluateRule(project, "{PROJECT.DisplayName}_{OUTPUT}.zip"));
            // A context name with no entry, PART here, throws ArgumentException.
            Assert.Throws<ArgumentException>(() => RuleEvaluator.EvaluateRule(project, "{PART.Name}"));
            // An unknown field on a known object throws IntegrationException when the third
            // argument is true.
            Assert.Throws<IntegrationException>(() => RuleEvaluator.EvaluateRule(project, "{PROJECT.Missing}", true));
        }

        [Fact]
        public void PropertyMappingRule_SourceAndTargetFollowTheDirection()
        {
            // 004 builds rules with ToPLM/ToCAD and reads them back through ObjectConfigRules.ToPLM()/ToCAD().
            var rules = new ObjectConfigRules();
            // A rule's direction decides which side is the source: ToPLM reads from the CAD side
            // and ToCAD from the PLM side, as the asserts below show.
            rules.PropertyMappingRules.Add(new PropertyMappingRule { CadSide = "{PROJECT.Property:Title}", PlmSide = "{FOLDER.Variable:Title}", MappingDirection = MappingDirection.ToPLM });
            rules.PropertyMappingRules.Add(new PropertyMappingRule { CadSide = "{PROJECT.Property:Rev}", PlmSide = "{FOLDER.Variable:Revision}", MappingDirection = MappingDirection.ToCAD });
            // Single also checks that each direction filter returns just its own rule.
            var toPlm = rules.ToPLM().Single();
            var toCad = rules.ToCAD().Single();
            Assert.Equal("{PROJECT.Property:Title}", toPlm.Source);
            Assert.Equal("{FOLDER.Variable:Title}", toPlm.Target);
            Assert.Equal("{FOLDER.Variable:Revision}", toCad.Source);
            Assert.Equal("{PROJECT.Property:Rev}", toCad.Target);
            // Setting Source after Target leaves Target as it was set.
            var copy = new PropertyMappingRule { Target = toPlm.Target, Source = "x" };
            Assert.Equal(toPlm.Target, copy.Target);
            Assert.Equal("x", copy.Source);
        }
    }

    public class ConfigTests : IDisposable
    {
        readonly TempDir dir = new TempDir();
        public void Dispose() { dir.Dispose(); }

        /// <summary>
        /// In the SSA, the Project folder and the Output file require a name rule and PcbBoard does
        /// not. The PROJECT context marks Locked as read-only. Output maps to PROJECT toward the
        /// vault and to FILE when coming back.
        /// </summary>
        const string Ssa = @"<ssa>
  <Folders><Folder ModelId=""Project"" NameRule=""true""><ToSwPdm TargetContext=""PROJECT"" /><FromSwPdm TargetContext=""FOLDER"" /></Folder></Folders>
  <Files>
    <File ModelId=""Output"" NameRule=""true""><ToSwPdm TargetContext=""PROJECT"" /><FromSwPdm TargetContext=""FILE"" /></File>
    <File ModelId=""PcbBoard"" NameRule=""false"" />
  </Files>
  <Contexts>
    <Context ModelId=""PROJECT""><Fields><Field Name=""Locked"" ReadOnly=""true"" /></Fields></Context>
  </Contexts>
</ssa>";

        /// <summary>
        /// Both required name rules are empty here. Output's fields cover three cases for a
        /// direction change: a plain field, a read-only field and a rule that combines two
        /// placeholders.
        /// </summary>
        const string Swpcb = @"<swpcb-swpdm>
  <General UseDefaultRootFolder=""true"" />
  <Folders><Folder ModelId=""Project"" NameRule="""" /></Folders>
  <Files>
    <File ModelId=""Output"" NameRule="""">
      <Fields>
        <Field Cad=""{PROJECT.Title}"" Pdm=""{FILE.Variable:Title}"" Direction=""FromPdm"" />
        <Field Cad=""{PROJECT.Locked}"" Pdm=""{FILE.Variable:Locked}"" Direction=""FromPdm"" />
        <Field Cad=""{PROJECT.A}{PROJECT.B}"" Pdm=""{FILE.Variable:AB}"" Direction=""FromPdm"" />
      </Fields>
    </File>
    <File ModelId=""PcbBoard"" NameRule="""" />
  </Files>
</swpcb-swpdm>";

        [Fact]
        public void ConfigManager_ReadsDefaultsFromResources_SavesAndReadsThroughFiles()
        {
            // After this Init the sections come from the default resources, which is why no
            // swpcb-swpdm.config exists in the folder yet.
            SWPDMConfigManager.Init(ConfigProviderFactory.GetFileConfigProvider(dir.Path), true);
            var swpcb = SWPDMConfigManager.SwpcbConfig();
            Assert.NotNull(swpcb);
            Assert.Equal("Project Pdf", swpcb.Outputs.AllowedOutputs);
            Assert.NotNull(swpcb.Folders["Project"]);
            Assert.NotNull(SWPDMConfigManager.SsaConfig().FindObjectByModelId("Output"));
            Assert.Equal("", SWPDMConfigManager.UserConfig().Vault.Name);
            Assert.False(File.Exists(Path.Combine(dir.Path, "swpcb-swpdm.config")));

            swpcb.Outputs.AllowedOutputs = "Project Pdf,Gerber";
            swpcb.General.UseDefaultRootFolder = true;
            // Saving writes swpcb-swpdm.config into the provider's folder.
            SWPDMConfigManager.SaveConfigurationSection(swpcb);
            Assert.True(File.Exists(Path.Combine(dir.Path, "swpcb-swpdm.config")));

            // After a second Init with false, SwpcbConfig(true) reads the saved file, which holds
            // the edits, and SsaConfig returns null.
            SWPDMConfigManager.Init(ConfigProviderFactory.GetFileConfigProvider(dir.Path), false);
            var reread = SWPDMConfigManager.SwpcbConfig(true);
            Assert.Equal("Project Pdf,Gerber", reread.Outputs.AllowedOutputs);
            Assert.True(reread.General.UseDefaultRootFolder);
            // Values that were not edited, such as ConfigVersion and the project name rule, also
            // come back from the saved file.
            Assert.Equal("2022 SP0", reread.ConfigVersion);
            Assert.Equal("{PROJECT.DisplayName}", reread.Folders["Project"].NameRule);
            Assert.Null(SWPDMConfigManager.SsaConfig());
            // The resource provider cannot save; it throws NotSupportedException.
            Assert.Throws<NotSupportedException>(() => ConfigProviderFactory.GetResourceConfigProvider(SWPDMConfigManager.DEFAULT_CONFIGS_PATH).SaveConfigSection("x.config", reread));
        }

        [Fact]
        public void ConfigValidator_ReportsFilesAndFoldersWithoutRequiredNameRule()
        {
            var provider = ConfigProviderFactory.GetFileConfigProvider(dir.Path);
            // DeserializeSectionFromString parses a section from text by its tag name, without
            // reading any file.
            var ssa = (SsaConfigurationSection)provider.DeserializeSectionFromString(Ssa, "ssa");
            var swpcb = (SwpcbConfigurationSection)provider.DeserializeSectionFromString(Swpcb, "swpcb-swpdm");
            // An object is reported when the SSA requires a name rule and the section leaves it
            // empty: Output and Project are reported, PcbBoard is not.
            var errors = ConfigValidator.CheckFilesFoldersNameRules(swpcb.Files, swpcb.Folders, ssa);
            Assert.Equal(new[] { "Output", "Project" }, errors.Select(e => e.FileFolder.ModelId).OrderBy(s => s).ToArray());
            Assert.All(errors, e => Assert.Equal(ValidationIssue.NameRuleNotSet, e.ValidationIssue));
            // Once Output's rule is filled in, only Project is reported.
            swpcb.Files["Output"].NameRule = "{PROJECT.DisplayName}";
            Assert.Single(ConfigValidator.CheckFilesFoldersNameRules(swpcb.Files, swpcb.Folders, ssa));
            // A collection tag in another letter case is read the same.
            var lower = (SwpcbConfigurationSection)provider.DeserializeSectionFromString(Swpcb.Replace("Files>", "files>"), "swpcb-swpdm");
            Assert.Equal(2, lower.Files.ConfigElements.Count);
        }

        [Fact]
        public void ObjectConfiguration_ChangesMappingDirectionOnlyWhereAllowed()
        {
            var provider = ConfigProviderFactory.GetFileConfigProvider(dir.Path);
            var ssa = (SsaConfigurationSection)provider.DeserializeSectionFromString(Ssa, "ssa");
            var output = ((SwpcbConfigurationSection)provider.DeserializeSectionFromString(Swpcb, "swpcb-swpdm")).Files["Output"];
            List<MappingRestriction> restrictions;

            // Fields are keyed by their CAD-side text. With FromPdm, the PDM side is the source.
            var title = output.Fields["{PROJECT.Title}"];
            Assert.Equal("{FILE.Variable:Title}", title.Source);
            // Turning a plain field toward the vault is allowed, with no restrictions.
            Assert.True(output.CanChangeRuleMappingDirection(title, FieldMappingDirection.ToPdm, ssa, out restrictions));
            Assert.Empty(restrictions);
            // ChangeRuleMappingDirection flips the direction to ToPdm and swaps source and target.
            output.ChangeRuleMappingDirection(title);
            Assert.Equal(FieldMappingDirection.ToPdm, title.MappingDirection);
            Assert.Equal("{PROJECT.Title}", title.Source);
            Assert.Equal("{FILE.Variable:Title}", title.Target);

            // Locked is read-only in the SSA's PROJECT context, so turning it toward the vault is
            // refused with ReadonlyTarget.
            Assert.False(output.CanChangeRuleMappingDirection(output.Fields["{PROJECT.Locked}"], FieldMappingDirection.ToPdm, ssa, out restrictions));
            Assert.Equal(MappingDirectionRestiction.ReadonlyTarget, restrictions.Single().Restriction);
            // A CAD side made of two placeholders cannot be turned around, and the refusal is
            // ComplexMapping.
            Assert.False(output.CanChangeRuleMappingDirection(output.Fields["{PROJECT.A}{PROJECT.B}"], FieldMappingDirection.ToPdm, ssa, out restrictions));
            Assert.Equal(MappingDirectionRestiction.ComplexMapping, restrictions.Single().Restriction);
            // Back from the vault: the vault-side rule's context must be the one the SSA allows (FILE).
            Assert.True(output.CanChangeRuleMappingDirection(title, FieldMappingDirection.FromPdm, ssa, out restrictions));
        }
    }

    public class UserConfigTests : IDisposable
    {
        readonly TempDir dir = new TempDir();
        /// <summary>
        /// The earlier values are kept so Dispose can restore them; restoring a null removes the
        /// variable.
        /// </summary>
        readonly string oldAppData = Environment.GetEnvironmentVariable("APPDATA"), oldAppData2 = Environment.GetEnvironmentVariable("AppData");

        public UserConfigTests()
        {
            // On Windows the two names are one variable; Mono keeps names case-sensitive and the code asks for %AppData%.
            Environment.SetEnvironmentVariable("APPDATA", dir.Path);
            Environment.SetEnvironmentVariable("AppData", dir.Path);
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("APPDATA", oldAppData);
            Environment.SetEnvironmentVariable("AppData", oldAppData2);
            dir.Dispose();
        }

        [Fact]
        public void UserConfig_SavesAndReadsTheVaultName()
        {
            // The user config path follows the redirected AppData into the temp folder.
            Assert.StartsWith(dir.Path, UserConfigManager.userConfigFullPath);
            // Before any file exists, the vault name is empty.
            Assert.Equal("", UserConfigManager.GetVault(false));
            UserConfigManager.SaveUserConfig("EngineeringVault");
            Assert.True(File.Exists(UserConfigManager.userConfigFullPath));
            Assert.Equal("EngineeringVault", UserConfigManager.GetVault(false));
        }
    }

    public class FileHelperTests : IDisposable
    {
        readonly TempDir dir = new TempDir();
        public void Dispose() { dir.Dispose(); }

        [Fact]
        public void Metadata_SaveAndLoad()
        {
            var md = new Metadata();
            md.SetValue("project", "ManagedProjectGUID", "{A1}");
            // FileMetadataIdPattern with 7 gives the id file_7, as the read-back shows. Values are
            // keyed by that id and a name.
            md.SetValue(string.Format(Metadata.FileMetadataIdPattern, 7), "PlmId", "1234");
            var file = Path.Combine(dir.Path, "metadata.xml");
            md.Save(file);

            var loaded = new Metadata();
            loaded.Load(file);
            Assert.Equal("{A1}", loaded.GetValue("project", "ManagedProjectGUID"));
            Assert.Equal("1234", loaded.GetValue("file_7", "PlmId"));
            // An id that was never set gives null rather than an exception.
            Assert.Null(loaded.GetValue("file_8", "PlmId"));
        }

        [Fact]
        public void ZipHelper_ZipsAndUnzipsAFolder()
        {
            var src = Path.Combine(dir.Path, "Board");
            Directory.CreateDirectory(Path.Combine(src, "Out"));
            File.WriteAllText(Path.Combine(src, "Board.PrjPcb"), "[Design]");
            File.WriteAllText(Path.Combine(src, "Out", "gerber.gbr"), "G04*");
            var zip = Path.Combine(dir.Path, "arch", "Board.zip");

            // With true the source folder itself goes into the archive, so the files unzip under
            // Board. The arch folder did not exist before this call.
            ZipHelper.ZipDirectory(src, zip, true);
            var target = Path.Combine(dir.Path, "unzipped");
            ZipHelper.UnZip(zip, target);
            Assert.Equal("[Design]", File.ReadAllText(Path.Combine(target, "Board", "Board.PrjPcb")));
            Assert.Equal("G04*", File.ReadAllText(Path.Combine(target, "Board", "Out", "gerber.gbr")));

            // The filter lets only the .gbr file into the new archive.
            ZipHelper.ZipDirectory(src, zip, false, f => f.EndsWith(".gbr"));
            var one = Path.Combine(dir.Path, "one.gbr");
            // ExtractFile matches the entry name regardless of case. It returns false when the
            // filtered archive lacks the file.
            Assert.True(ZipHelper.ExtractFile(zip, "GERBER.GBR", one));
            Assert.False(ZipHelper.ExtractFile(zip, "Board.PrjPcb", Path.Combine(dir.Path, "none")));
            Assert.Equal("G04*", File.ReadAllText(one));
        }

        [Fact]
        public void ConfigReaderHelper_ReadsAndWritesIniInMemory()
        {
            var file = Path.Combine(dir.Path, "Board.PrjPcb");
            // The file holds a comment, an empty value, a quoted value and a value that contains
            // an equals sign.
            File.WriteAllLines(file, new[] { "# comment", "[Design]", "Version=1.0", "ManagedProjectGUID=", "[Document1]", "DocumentPath=\"Sheet1.SchDoc\"", "X=a=b" });
            var ini = new ConfigReaderHelper();
            ini.LoadFromFile(file);
            // With true the surrounding quotes are stripped. Only the first equals sign splits key
            // from value, so X reads a=b.
            Assert.Equal("Sheet1.SchDoc", ini.GetProperty("Document1", "DocumentPath", true));
            Assert.Equal("a=b", ini.GetProperty("Document1", "X"));
            // With true the new value is written in quotes, as the reread value shows.
            ini.SetProperty("Design", "ManagedProjectGUID", "1B2C", true);
            ini.SaveToFile(file);

            var reread = new ConfigReaderHelper();
            reread.LoadFromFile(file);
            Assert.Equal("\"1B2C\"", reread.GetProperty("Design", "ManagedProjectGUID"));
            // GetProperty also accepts a section object taken from ConfigData.
            Assert.Equal("1.0", reread.GetProperty(reread.ConfigData["Design"], "Version"));
            // Comment lines are not kept when the file is saved.
            Assert.DoesNotContain("# comment", File.ReadAllLines(file));
        }
    }
}
