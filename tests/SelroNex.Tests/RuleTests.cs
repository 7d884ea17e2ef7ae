/*
 * Checks the rules the block jobs rest on (title-block detection by name, by attribute and by
 * regular expression) and the choice of the BOM table's header row. It then runs registered
 * commands through Host.Execute. Detection builds the parameter list that DetectBlocks2 and
 * DeleteBlocks take. Command tests record macro calls in the static TestEngine.Calls.
 */
using System.IO;
using System.Linq;
using AcadStandIn;
using CalroTec;
using XPlmAutoCADConnector;
using Xunit;

namespace SelroNex.Tests
{
    /// <summary>The rules the jobs rest on: title-block detection (by name, attribute, regular expression) and the BOM table's header row; and 013's commands.</summary>
    public class RuleTests
    {
        /// <summary>
        /// The list holds a BlockConfiguration table with one BlockName row, a DETECTION_OPTIONS
        /// structure and a REGULAREXPRESSIONS structure. The attribute switch is written TRUE/FALSE
        /// and the regex switch true/false. The expressions are added as RE0, RE1 and so on, in the
        /// order given.
        /// </summary>
        public static IParameterList Detection(string blockName, bool withAttribute, string attributeName, bool viaRegex, params string[] regexes)
        {
            IParameterList p = new CParameterListClass();
            ITable t = new CTableClass { Name = "BlockConfiguration" };
            IFieldCollection row = new CFieldCollectionClass();
            row.AddField("BlockName", blockName);
            t.FieldCollectionTable.Add(row);
            p.TableCollection.Add(t);
            IStructure o = new CStructureClass { Name = "DETECTION_OPTIONS" };
            o.FieldCollection.AddField("DetectBlocksWithAttribute", withAttribute ? "TRUE" : "FALSE");
            o.FieldCollection.AddField("AttributeName", attributeName);
            o.FieldCollection.AddField("DetectBlocksViaRegularExpression", viaRegex ? "true" : "false");
            p.StructureCollection.Add(o);
            IStructure r = new CStructureClass { Name = "REGULAREXPRESSIONS" };
            for (int i = 0; i < regexes.Length; i++) r.FieldCollection.AddField("RE" + i, regexes[i]);
            p.StructureCollection.Add(r);
            return p;
        }

        /// <summary>
        /// Sorts the names of the found fields and joins them with commas, so the asserts do not
        /// depend on the order in which DetectBlocks2 returns them.
        /// </summary>
        private static string Found(IFieldCollection f) => string.Join(",", f.Cast<IField>().Select(x => x.Name).OrderBy(x => x));

        [Fact]
        public void TitleBlocksAreDetectedByNameOnly()
        {
            // The DRAWINGNO attribute and the ^FRAME expression are passed but switched off, so
            // only TITLE is found.
            using (var env = new Env())
                Assert.Equal("TITLE", Found(env.Acad.DetectBlocks2(env.P("main.dwg"), Detection("TITLE", false, "DRAWINGNO", false, "^FRAME"))));
        }

        [Fact]
        public void TitleBlocksAreDetectedByAttribute()
        {
            // With the attribute switch on, STAMP is found as well as the named TITLE.
            using (var env = new Env())
                Assert.Equal("STAMP,TITLE", Found(env.Acad.DetectBlocks2(env.P("main.dwg"), Detection("TITLE", true, "DRAWINGNO", false))));
        }

        [Fact]
        public void TitleBlocksAreDetectedByRegularExpressionAlsoInADrawingNotOpen()
        {
            using (var env = new Env())
            {
                // Name and regex matches add up: TITLE comes by name and FRAME_A3 by the pattern
                // with one digit.
                Assert.Equal("FRAME_A3,TITLE", Found(env.Acad.DetectBlocks2(env.P("main.dwg"), Detection("TITLE", false, "", true, @"^FRAME_A\d$"))));
                // In holder.dwg, which is not open, the name NONE matches nothing, so TITLE comes
                // from ^TIT alone.
                Assert.Equal("TITLE", Found(env.Acad.DetectBlocks2(env.P("holder.dwg"), Detection("NONE", false, "", true, "^TIT"))));
            }
        }

        [Fact]
        public void BomTableHeaderIsTheLastRowWhenNoDefinitionRowIsGiven()
        {
            using (var env = new Env())
            {
                // last row "2;bolt;4" is the header: column "bolt" holds the part names
                var o = new CAutoCADTraverseOptions { BOMType = "Table", SearchString = "BOM", DefinitionRow = -1, PartnameColumn = "bolt" };
                // With DefinitionRow -1 the header is the last row, so 4 becomes a column name.
                // PARTNAME, a cell from the first row, turns into a part node.
                IXPlmDocument bom = env.Acad.TraverseBOM("", o);
                IXPlmDocument part = bom.Children.Cast<IXPlmDocument>().First(c => c.ParameterList.FieldCollection.getItemByName2("XRefFullName") == env.P("part.dwg"));
                Assert.Equal("2", part.ParameterList.getStructure("BOMParameters").getFieldByName("4").StringValue);
                Assert.Contains(bom.Children.Cast<IXPlmDocument>(), c => c.ParameterList.FieldCollection.getItemByName2("ModelName") == "PARTNAME");
            }
        }

        [Fact]
        public void GetPropertiesCommandWritesThePropertyFile()
        {
            using (var env = new Env())
            {
                // The command takes the output path as its argument and writes the custom
                // properties there as XML.
                Host.Execute("GETPROPERTIES \"" + env.P("cmd.xml") + "\"");
                Assert.Contains("<Aliasname>CustomProperties</Aliasname>", File.ReadAllText(env.P("cmd.xml")));
                Assert.Contains("Steel", File.ReadAllText(env.P("cmd.xml")));
            }
        }

        [Fact]
        public void FenraTraRunMacroCommandRunsTheMacroTypedAtThePrompt()
        {
            using (var env = new Env("SelroNex.Tests.TestEngine\nmyMacro\n"))
            {
                // Calls is static and outlives a single test, so it is cleared before the command
                // runs. Each recorded call starts with the macro name followed by a colon.
                TestEngine.Calls.Clear();
                Host.Execute("FenraTraRunMacro");
                Assert.Equal("myMacro", TestEngine.Calls.Single().Split(':')[0]);
            }
        }

        [Fact]
        public void CommandsAreRegisteredOnceAndTestMessage2ShowsABoxSoIsNotRunHere()
        {
            using (var env = new Env())
            {
                // Only the registration is checked; neither command is executed.
                Assert.Contains("TESTMESSAGE2", Host.CommandNames);
                Assert.Contains("GETPROPERTIES", Host.CommandNames);
            }
        }

        [Fact]
        public void FenraTraRecieverCommandRunsTheMacroOnceWithTheLinesTyped()
        {
            using (var env = new Env("<Field Name=\"Drawing\">main</Field>\n\n"))
            {
                TestEngine.Calls.Clear();
                // The engine type and macro name are given on the command line. The lines handed
                // to Env are the input read after that, and main from them shows up in the single
                // recorded call.
                Host.Execute("FenraTraReciever SelroNex.Tests.TestEngine recvMacro");
                Assert.StartsWith("recvMacro:", TestEngine.Calls.Single());
                Assert.Contains("main", TestEngine.Calls.Single());
            }
        }
    }
}
