/*
 * Tests the framework utilities against a private root folder. The constructor writes property,
 * message and transaction XML files, points FenraTraRootDir at them and loads them with
 * ReadXmlConfigurationFiles. Each test then works through that one CXPlmUtilities instance. Topics
 * are filling a transaction from a document, lookup across property files, messages, encrypted
 * fields, reaching a script engine by name, log levels, path helpers and field-collection rules.
 * Dispose clears the variable, calls XPlmConfiguration.Read and deletes the folder.
 */
using System;
using System.IO;
using System.Linq;
using CalroTec;
using SolmeTro;
using XPlmComLog;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Framework.Tests
{
    /// <summary>A script engine as the framework finds it: by its ProgId, with RunMacro and RunMacro2.</summary>
    [System.Runtime.InteropServices.ProgId("FrameworkTests.EchoEngine")]
    public class EchoEngine
    {
        /// <summary>
        /// Echoes the input field In into the output under the macro's name, so a test sees which
        /// method name and which input reached the engine.
        /// </summary>
        public void RunMacro(string methodName, ref CParameterList pInput, ref CParameterList pOutput) =>
            pOutput.FieldCollection.AddField(methodName, pInput.FieldCollection.getItemByName2("In"));

        /// <summary>
        /// Receives whole documents and does the same echo through their ParameterList.
        /// </summary>
        public void RunMacro2(string methodName, ref CXPlmDocument pInput, ref CXPlmDocument pOutput) =>
            pOutput.ParameterList.FieldCollection.AddField(methodName, pInput.ParameterList.FieldCollection.getItemByName2("In"));
    }

    public class FrameworkTests : IDisposable
    {
        /// <summary>
        /// Set per instance. xunit creates a new class instance for each test, so every test gets
        /// its own root.
        /// </summary>
        private readonly string root = Path.Combine(Path.GetTempPath(), "fwtests-" + Guid.NewGuid().ToString("N"));
        private readonly IXPlmUtilities u = new CXPlmUtilities();

        public FrameworkTests()
        {
            Directory.CreateDirectory(Path.Combine(root, "xml"));
            File.WriteAllText(Path.Combine(root, "xml", "Properties.xml"), "<Properties><Property Name=\"A\">1</Property><Property Name=\"B\">base</Property></Properties>");
            // Redefines B. GetProperty then returns "part", not the "base" from Properties.xml.
            File.WriteAllText(Path.Combine(root, "xml", "Properties.Part.xml"), "<Properties><Property Name=\"B\">part</Property></Properties>");
            File.WriteAllText(Path.Combine(root, "xml", "Messages.xml"), "<Messages><Message Id=\"0021\">Error:</Message></Messages>");
            // The template has an empty ModelFullName, a preset field, a header structure and a
            // Vault structure whose empty fields are filled by name from the document.
            File.WriteAllText(Path.Combine(root, "xml", "T.xml"),
                "<FenraTra><Transaction><Aliasname>getFileDetail</Aliasname><Import><ParameterList>" +
                "<Field Name=\"ModelFullName\"></Field><Field Name=\"Preset\">x</Field>" +
                "<Structure Name=\"XPlmHeader\"><Field Name=\"functionmodule\">getFileDetail</Field></Structure>" +
                "<Structure Name=\"Vault\"><Field Name=\"VaultName\"></Field><Field Name=\"Title\"></Field></Structure>" +
                "</ParameterList></Import></Transaction></FenraTra>");
            Environment.SetEnvironmentVariable("FenraTraRootDir", root);
            // Loaded once per test after the variable is set. A test that adds a file calls it
            // again.
            u.ReadXmlConfigurationFiles();
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("FenraTraRootDir", null);
            XPlmConfiguration.Read();
            Directory.Delete(root, true);
        }

        [Fact]
        public void TransactionIsFilledFromTheDocument()
        {
            IXPlmDocument doc = new CXPlmDocument();
            doc.ParameterList.FieldCollection.AddField("ModelFullName", "/w/a.prt");
            doc.ParameterList.FieldCollection.AddField("Preset", "y");
            var vault = new CStructure { Name = "Vault" };
            vault.FieldCollection.AddField("VaultName", "V1");
            vault.FieldCollection.AddField("Title", "old");
            doc.ParameterList.StructureCollection.Add(vault);
            // The document has both Vault.Title "old" and a top-level Title "new". The assertion
            // below shows the top-level field fills the template's Vault.Title.
            doc.ParameterList.FieldCollection.AddField("Title", "new");

            IParameterList list = u.GetXmlParameterList("T.xml", "getFileDetail", doc);

            Assert.Equal("/w/a.prt", list.FieldCollection.getItemByName2("ModelFullName"));
            // The template value "x" stays even though the document has "y".
            Assert.Equal("x", list.FieldCollection.getItemByName2("Preset"));
            Assert.Equal("getFileDetail", list.getFieldFromStructureCollection("functionmodule", "XPlmHeader").StringValue);
            Assert.Equal("V1", list.getFieldFromStructureCollection("VaultName", "Vault").StringValue);
            Assert.Equal("new", list.getFieldFromStructureCollection("Title", "Vault").StringValue);
        }

        [Fact]
        public void AbsentAliasGivesNull()
        {
            // Both entry points give null, not an empty list, for an absent alias. The first finds
            // "T.xml" by name in the root's xml folder.
            Assert.Null(u.GetXmlParameterList("T.xml", "noSuchAlias"));
            Assert.Null(u.GetXmlParameterListFromXMLString(File.ReadAllText(Path.Combine(root, "xml", "T.xml")), "noSuchAlias", null));
        }

        [Fact]
        public void PropertiesAndMessagesComeFromEveryFileAndAbsentOnesAreNull()
        {
            Assert.Equal("1", u.GetProperty("A"));
            Assert.Equal("part", u.GetProperty("B"));
            Assert.Null(u.GetProperty("NoSuchProperty"));
            // A message is also reached through the object that CXPlmClassFactory.Create returns.
            Assert.Equal("Error:", new CXPlmClassFactory().Create().GetMessage("0021"));
            Assert.Null(u.GetMessage("9999"));
            Assert.Equal(root, u.GetEnv("FenraTraRootDir"));
        }

        [Fact]
        public void EvraTraFieldInAPropertyFileIsReadUnderItsName()
        {
            // The field from Encrypt, written with toXMLString, serves as a Property element, and
            // reading the property files yields the plain value under the field's name.
            File.WriteAllText(Path.Combine(root, "xml", "Properties.Db.xml"), "<Properties>" + u.Encrypt("DbPassword", "secret").toXMLString() + "</Properties>");
            u.ReadXmlConfigurationFiles();
            Assert.Equal("secret", u.GetProperty("DbPassword"));
        }

        [Fact]
        public void EncryptedFieldIsReadPlain()
        {
            IField f = u.Encrypt("Password", "secret");
            // StringValue holds the encrypted form. Reading the transaction back gives the plain
            // value.
            Assert.NotEqual("secret", f.StringValue);
            string xml = "<FenraTra><Transaction><Aliasname>logon</Aliasname><Import><ParameterList>" + f.toXMLString() + "</ParameterList></Import></Transaction></FenraTra>";
            Assert.Equal("secret", u.GetXmlParameterListFromXMLString(xml, "logon", null).FieldCollection.getItemByName2("Password"));
        }

        [Fact]
        public void RunMacroReachesTheEngineByProgId()
        {
            IParameterList pIn = new CParameterList(), pOut = new CParameterList();
            pIn.FieldCollection.AddField("In", "v");
            // The first argument is the ProgId set on EchoEngine.
            u.RunMacro("FrameworkTests.EchoEngine", "job", ref pIn, ref pOut);
            Assert.Equal("v", pOut.FieldCollection.getItemByName2("job"));

            IXPlmDocument dIn = new CXPlmDocument(), dOut = new CXPlmDocument();
            dIn.ParameterList.FieldCollection.AddField("In", "w");
            // RunMacro2 is given the full type name, not the ProgId, and still reaches the engine.
            u.RunMacro2("Framework.Tests.EchoEngine", "job2", ref dIn, ref dOut);
            Assert.Equal("w", dOut.ParameterList.FieldCollection.getItemByName2("job2"));

            Assert.ThrowsAny<Exception>(() => u.RunMacro("No.Such.Engine", "job", ref pIn, ref pOut));
        }

        [Fact]
        public void LogWritesOnlyEntriesWithinItsLevel()
        {
            // The test does not create the log folder, so a successful ReadAllText below shows
            // that the log manager creates it.
            string file = Path.Combine(root, "log", "t.log");
            ILogManager log = new LogManager();
            log.RegisterName("T", "Test");
            var fields = new CFieldCollection();
            fields.AddField("File", file);
            // With level 3, info at level 3 is written, info at level 4 is dropped, and an error
            // at level 1 is written.
            fields.AddField("LogLevel", 3);
            Assert.True(log.Create(fields));
            log.WriteInfo("T", 3, "kept");
            log.WriteInfo("T", 4, "dropped");
            log.WriteError("T", 1, "error kept");
            string text = File.ReadAllText(file);
            Assert.Contains("kept", text);
            Assert.Contains("error kept", text);
            Assert.DoesNotContain("dropped", text);

            ILogManager off = new LogManager();
            // Without a File field, Create returns false and the manager stays disabled.
            Assert.False(off.Create(new CFieldCollection()));
            Assert.False(off.Enabled);
        }

        [Fact]
        public void PathHelpers()
        {
            // The extension is the part after the last dot, upper-cased: "a.b.prt" gives "PRT". A
            // dot in a folder name, as in "/w.d/noext", is not taken as an extension.
            Assert.Equal("PRT", u.GetExtension(@"C:\w\a.b.prt"));
            Assert.Equal("", u.GetExtension("/w.d/noext"));
            Assert.Equal("a.prt", u.GetNameByPath(@"C:\w\a.prt"));
            // Both separator kinds are handled. A bare name without a folder gives null.
            Assert.Equal(@"C:\w", u.GetPathByFullname(@"C:\w\a.prt"));
            Assert.Equal("/w", u.GetPathByFullname("/w/a.prt"));
            Assert.Null(u.GetPathByFullname("a.prt"));
            Assert.Equal(@"C:\w\a", u.RemoveExtension(@"C:\w\a.prt"));
            // A path whose only dot is in a folder name is returned unchanged.
            Assert.Equal("/w.d/a", u.RemoveExtension("/w.d/a"));
        }

        [Fact]
        public void DataModelRules()
        {
            IFieldCollection fc = new CFieldCollection();
            fc.AddField("Name", "a");
            fc.AddField("Other", 1);
            // Lookup by name ignores case, and fc[1] is the first field added, so the indexer
            // starts at 1.
            Assert.Same(fc[1], fc.getItemByName("NAME"));
            Assert.Equal("1", fc.getItemByName2("other"));
            // getItemByName2 returns the value as a string (1 gives "1") and "" for a missing
            // name.
            Assert.Equal("", fc.getItemByName2("missing"));

            IFieldCollection upd = new CFieldCollection();
            upd.AddField("name", "b");
            upd.AddField("New", "n");
            // Update matches names ignoring case. "name" sets Name to "b" and keeps its casing,
            // while "New" is appended, giving three fields.
            fc.Update(upd);
            Assert.Equal(3, fc.Count);
            Assert.Equal("b", fc[1].StringValue);
            fc.Update2(new CField { Name = "Other", Value = 2 });
            Assert.Equal("2", fc.getItemByName2("Other"));

            IParameterList list = new CParameterList { FieldCollection = fc };
            // Changing the clone's field leaves the original at "b". The original keeps its field
            // order.
            IParameterList copy = list.clone();
            copy.FieldCollection.getItemByName("Name").Value = "changed";
            Assert.Equal("b", list.FieldCollection.getItemByName2("Name"));
            Assert.Equal(new[] { "Name", "Other", "New" }, list.FieldCollection.Cast<IField>().Select(f => f.Name));
        }
    }
}
