/*
 * Checks the rule objects that the jobs rest on, using xUnit facts that each build their own small
 * project in memory through Board, so no state passes between facts. Output definitions are looked
 * up by outputer name and by type. PLM file names and subfolder paths come from naming-rule
 * templates resolved against project, output, part and variant properties. BOM headers are derived
 * from a project's variants, and a component list is filtered through whichever filtration
 * strategy the header holds.
 */
using System.Collections.Generic;
using System.Linq;
using GarleVo.SWPCB;
using GarleVo.SWPCB.BOM;
using SolidworksPCBCommon.Rules;
using Xunit;

namespace DortaNia.Tests
{
    /// <summary>The rules the jobs rest on: output lookup by name, rule-based names, BOM headers and filtering by variant.</summary>
    public class RuleTests
    {
        [Fact]
        public void Outputs_are_looked_up_by_outputer_name_and_by_type()
        {
            // The name lookup also answers for "bom" in lower case, GetOutput looks up by type,
            // and an unknown outputer name gives null rather than throwing.
            Assert.Equal("Gerber Files", Outputs.GetOutputByName("Gerber").UiName);
            Assert.Equal("BOM_PartType", Outputs.GetOutputByName("bom").Type);
            Assert.Equal("Design Rules Check", Outputs.GetOutputByName("DRC").Type);
            Assert.Equal("Project Pdf", Outputs.GetOutputByName("Project Pdf").Type);
            Assert.Equal("Pick Place", Outputs.GetOutput("Pick Place").OutputerName);
            Assert.Null(Outputs.GetOutputByName("Differences Report"));
        }

        /// <summary>
        /// Builds a project named "Board.PrjPcb" with a single variant "Lite"; the variant's
        /// constructor is given the project it belongs to.
        /// </summary>
        static Project Board()
        {
            var p = new Project { Name = "Board.PrjPcb", Location = "/tmp/Board/Board.PrjPcb" };
            p.Variants.Add(new Variant("Lite", p));
            return p;
        }

        [Fact]
        public void Names_follow_the_naming_rules_and_the_default_extensions()
        {
            var project = Board();
            var archive = new ProjectArchive(project);
            archive.GetConfigRules().PlmNamingRule = "{PROJECT.DisplayName}";
            // The template resolves to the project name without ".PrjPcb", and the archive's own
            // extension is appended: "Board.PrjPcb" gives "Board" and then "Board.pcbzip".
            Assert.Equal("Board.pcbzip", archive.CalculatePlmFileName());

            var output = new Output(Outputs.GetOutputByName("Gerber")) { Project = project };
            output.GetConfigRules().PlmNamingRule = "{PROJECT.DisplayName}_{OUTPUT.OutputerName}";
            // The display name and the outputer name are joined as the template says, and the
            // Gerber output adds ".zip": "Board" + "_" + "Gerber" + ".zip".
            Assert.Equal("Board_Gerber.zip", output.CalculatePlmFileName());

            var part = new Component { Project = project };
            part.CadProperties["PartNumber"] = "RC0603/10K";
            part.GetConfigRules().PlmNamingRule = "{PART.Property:PartNumber}";
            part.GetConfigRules().PlmSubFolderRule = "{PART.Property:Comment}";
            // The "/" in "RC0603/10K" turns into "_" in the file name, and parts take the
            // ".swpcb.cvd" extension.
            Assert.Equal("RC0603_10K.swpcb.cvd", part.CalculatePlmFileName("unassigned_part"));
            part.CadProperties.Remove("PartNumber");
            // With PartNumber removed, the rule has no value left, so the name passed in is used
            // in its place.
            Assert.Equal("unassigned_part.swpcb.cvd", part.CalculatePlmFileName("unassigned_part"));
            part.CadProperties["Comment"] = "Resistors";
            // The subfolder rule gives "Resistors" only once the Comment property it refers to has
            // been set.
            Assert.Equal("Resistors", part.CalculatePlmPath());
        }

        [Fact]
        public void Bom_headers_come_one_per_variant_plus_one_for_the_project()
        {
            var project = Board();
            var byVariant = new BomHeaderByVariantStrategy(project).GetBomHeaders();
            var global = new BomHeaderProjectGlobalStrategy(project).GetBomHeaders();
            // One variant yields exactly one per-variant header, whose MetadataId is the variant
            // name followed by "_variant_bomheader"; the global strategy yields a single
            // "nonvariant_bomheader".
            Assert.Equal("Lite_variant_bomheader", byVariant.Single().MetadataId);
            Assert.Equal("nonvariant_bomheader", global.Single().MetadataId);
            // The header is given the project so that the PROJECT token in its rule has a source;
            // {VARIANT.Id} resolves to "Lite", and BOM headers take ".pcbbom.cvd".
            byVariant[0].Project = project;
            byVariant[0].GetConfigRules().PlmNamingRule = "{PROJECT.DisplayName}_{VARIANT.Id}_BOM";
            Assert.Equal("Board_Lite_BOM.pcbbom.cvd", byVariant[0].CalculatePlmFileName());
        }

        /// <summary>
        /// Keeps a component unless its NotFittedIn property equals the context's "Variant" entry;
        /// the context is read only for components that carry that property.
        /// </summary>
        class FittedInVariant : BomFiltrationStrategy
        {
            public override bool AcceptBomComponent(Component c, Dictionary<string, object> ctx)
                => !c.CadProperties.ContainsKey("NotFittedIn") || c.CadProperties["NotFittedIn"] != (string)ctx["Variant"];
        }

        [Fact]
        public void A_bom_is_filtered_by_its_strategy_and_accept_all_keeps_every_part()
        {
            var bom = new List<Component> { new Component { ComponentId = "R1" }, new Component { ComponentId = "R2" } };
            bom[1].CadProperties["NotFittedIn"] = "Lite";
            var header = new BomHeader { IsVariantSpecific = true, BomFiltrationStrategy = new FittedInVariant() };
            // R2 is marked as not fitted in "Lite", so filtering with Variant = "Lite" leaves only
            // R1.
            Assert.Equal(new[] { "R1" }, header.FilterBom(bom, new Dictionary<string, object> { ["Variant"] = "Lite" }).Select(c => c.ComponentId));
            header.BomFiltrationStrategy = new BomFiltrationAcceptAllStrategy();
            // The accept-all strategy is called with a null context and still returns both parts.
            Assert.Equal(2, header.FilterBom(bom, null).Count);
        }
    }
}
