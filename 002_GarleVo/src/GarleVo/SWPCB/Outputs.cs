/*
 * Holds a fixed catalogue of output definitions as static Output instances and exposes lookups
 * over a lazily built list of them. OutputsEnum creates the list on its first call and returns
 * that same list afterwards, so GetOutput and GetOutputByName search whatever it holds, in
 * insertion order. GetOutput matches on Type and GetOutputByName on OutputerName; both return the
 * first match or null. Only the definitions added inside OutputsEnum can be found through these
 * lookups.
 */
using System;
using System.Collections.Generic;
using System.IO;
using SolidworksPCBCommon;
using GarleVo.SWPCB.BOM;
namespace GarleVo.SWPCB
{
    public class Outputs
    {
        /// <summary>
        /// Each object-initializer entry sets every flag explicitly. CanGenerateNetlist is false in
        /// every one, every entry whose Extension is zip also sets RequireArchiving, and the pdf
        /// entries set no generate flag at all.
        /// </summary>
        private static Output AdvPcb3DPrint = new Output() { Type = "PCB 3D Print", UiName = "PCB 3D Print", OutputerName = "PCB 3D Print", SupportVariants = true, Extension = "pdf", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = false, RequireArchiving = false, RequireCompile = false };
        private static Output AdvPcb3DVideo = new Output() { Type = "PCB 3D Video", UiName = "PCB 3D Video", OutputerName = "PCB 3D Video", SupportVariants = true, Extension = "wmv", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = false, RequireArchiving = false, RequireCompile = false };
        /// <summary>
        /// Type, UiName and OutputerName differ here, so a lookup must use the field its method
        /// compares: Type for GetOutput, OutputerName for GetOutputByName.
        /// </summary>
        private static Output AssyTestPoint = new Output() { Type = "Test Points For Assembly", UiName = "Test Point Report", OutputerName = "Test Points", SupportVariants = true, Extension = "zip", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = true, RequireArchiving = true, RequireCompile = false };
        private static Output BoardStackReport = new Output() { Type = "Board Stack Report", UiName = "Report Board Stack", OutputerName = "Report Board Stack", SupportVariants = false, Extension = "", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = true, RequireArchiving = false, RequireCompile = false };
        /// <summary>
        /// The only entry that sets CanGenerateReport and RequireCompile. GetOutput with
        /// BOM_PartType and GetOutputByName with BOM both return this same instance.
        /// </summary>
        private static Output BOM = new Output() { Type = "BOM_PartType", UiName = "Bill of Materials", OutputerName = "BOM", SupportVariants = true, Extension = "zip", CanGenerateNetlist = false, CanGenerateReport = true, CanGenerateFiles = false, RequireArchiving = true, RequireCompile = true };
        /// <summary>
        /// Built through the four-argument constructor, so its remaining properties keep whatever
        /// that constructor assigns; it is not placed in the lookup list.
        /// </summary>
        private static Output DiffReport = new Output("Differences Report", "Differences Report", false, "out");
        /// <summary>
        /// It generates files but is not a zip, and RequireArchiving stays false.
        /// </summary>
        private static Output DRC = new Output() { Type = "Design Rules Check", UiName = "Design Rules Check", OutputerName = "DRC", SupportVariants = true, Extension = "vary", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = true, RequireArchiving = false, RequireCompile = false };
        private static Output Drill = new Output() { Type = "NC Drill", UiName = "NC Drill Files", OutputerName = "NC Drill", SupportVariants = true, Extension = "zip", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = true, RequireArchiving = true, RequireCompile = false };
        private static Output Environment = new Output("Configuration compliance", "Environment configuration compliance check", false, "out");
        /// <summary>
        /// Unlike most file-generating entries it does not support variants, and its html result is
        /// not archived.
        /// </summary>
        private static Output ERC = new Output() { Type = "Electrical Rules Check", UiName = "Electrical Rules Check", OutputerName = "ERC", SupportVariants = false, Extension = "html", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = true, RequireArchiving = false, RequireCompile = false };
        private static Output ExportSTEP = new Output() { Type = "ExportSTEP", UiName = "Export STEP", OutputerName = "ExportSTEP", SupportVariants = true, Extension = "zip", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = true, RequireArchiving = true, RequireCompile = false };
        private static Output Gerber = new Output() { Type = "Gerber", UiName = "Gerber Files", OutputerName = "Gerber", SupportVariants = true, Extension = "zip", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = true, RequireArchiving = true, RequireCompile = false };
        private static Output GerberX2 = new Output() { Type = "Gerber X2", UiName = "Gerber X2 Files", OutputerName = "GerberX2", SupportVariants = false, Extension = "zip", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = true, RequireArchiving = true, RequireCompile = false };
        private static Output ODB = new Output() { Type = "ODB", UiName = "ODB++ Files", OutputerName = "ODB", SupportVariants = true, Extension = "zip", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = true, RequireArchiving = true, RequireCompile = false };
        /// <summary>
        /// Entries from here through PcbPrint_CompositeDrill use the four-argument constructor and
        /// all pass out as the last argument; none of them is added in OutputsEnum.
        /// </summary>
        private static Output PcbLibPrint = new Output("PCBLIB Print", "PCBLIB Prints", false, "out");
        private static Output PcbPrint_Final = new Output("Final", "Final Artwork Prints", true, "out");
        private static Output PcbPrint_Composite = new Output("Composite", "Composite Drawing", false, "out");
        private static Output PcbPrint_Plane = new Output("Plane", "Power-Plane Prints", false, "out");
        private static Output PcbPrint_Mask = new Output("Mask", "Solder/Paste Mask Prints", false, "out");
        private static Output PcbPrint_Drill = new Output("Drill", "Drill Drawing/Guides", false, "out");
        private static Output PcbPrint_Assembly = new Output("Assembly", "Assembly Drawings", true, "out");
        private static Output PcbPrint_CompositeDrill = new Output("CompositeDrill", "Composite Drill Drawing", false, "out");
        private static Output PcbPrint_PCB_Print = new Output() { Type = "PCB Print", UiName = "PCB Prints", OutputerName = "PCB Print", SupportVariants = false, Extension = "pdf", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = false, RequireArchiving = false, RequireCompile = false };
        /// <summary>
        /// UiName here is a phrase rather than a label, but neither lookup compares UiName.
        /// </summary>
        private static Output PickPlace = new Output() { Type = "Pick Place", UiName = "Generates pick and place files", OutputerName = "Pick Place", SupportVariants = true, Extension = "zip", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = true, RequireArchiving = true, RequireCompile = false };
        private static Output IPC2581 = new Output() { Type = "IPC2581", UiName = "IPC2581 Files", OutputerName = "IPC2581", SupportVariants = false, Extension = "zip", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = true, RequireArchiving = true, RequireCompile = false };
        /// <summary>
        /// The constructor-built entries between here and WaveSimPrint are not added in OutputsEnum
        /// either, so GetOutput and GetOutputByName never return them.
        /// </summary>
        private static Output ReportComponents = new Output("ComponentCrossReference", "Component Cross Reference Report", true, "out");
        private static Output ReportHierarchy = new Output("ReportHierarchy", "Report Project Hierarchy", true, "out");
        private static Output ReportPrint = new Output("Report Print", "Report Prints", false, "out");
        private static Output SaveDxf = new Output() { Type = "AutoCAD dwg/dxf PCB", UiName = "AutoCAD dwg/dxf File PCB", OutputerName = "AutoCAD PCB", SupportVariants = false, Extension = "zip", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = true, RequireArchiving = true, RequireCompile = false };
        private static Output SchPrint = new Output() { Type = "Schematic Print", UiName = "Schematic Prints", OutputerName = "Schematic Print", SupportVariants = true, Extension = "pdf", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = false, RequireArchiving = false, RequireCompile = false };
        private static Output SimpleBOM = new Output("SimpleBOM", "Simple BOM", true, "out");
        private static Output SimView = new Output("SimView Print", "SimView Prints", false, "out");
        private static Output SinglePinNetReporter = new Output("SinglePinNetReporter", "Report Single Pin Nets", true, "out");
        private static Output TextPrint = new Output("Text Print", "Text Print", false, "out");
        private static Output UpdateFromPCBLibraries = new Output("Footprint Comparison Report", "Footprint Comparison Report", false, "out");
        private static Output WavePrint = new Output("Wave Print", "Wave Prints", false, "out");
        private static Output WaveSimPrint = new Output("WaveSim Print", "WaveSim Prints", false, "out");
        /// <summary>
        /// Type and OutputerName are the same string, so either lookup finds this entry with
        /// Project Pdf.
        /// </summary>
        private static Output PROJECT_PDF = new Output() { Type = "Project Pdf", UiName = "Project Pdf", OutputerName = "Project Pdf", SupportVariants = false, Extension = "pdf", CanGenerateNetlist = false, CanGenerateReport = false, CanGenerateFiles = false, RequireArchiving = false, RequireCompile = false };
        /// <summary>
        /// Null until the first OutputsEnum call; after that it holds the shared cached list, and
        /// nothing here resets it.
        /// </summary>
        private static List<Output> _allowedOutputsEnum = null;
        
        /// <summary>
        /// Walks OutputsEnum, so it triggers the lazy build. An unknown type gives null, which
        /// callers must check.
        /// </summary>
        public static Output GetOutput(string outputType)
        {
            foreach (Output output in OutputsEnum())
            {
                if (output.Type.EqualsWith(outputType))
                {
                    return output;
                }
            }
            return null;
        }

        /// <summary>
        /// Same walk as GetOutput, but comparing OutputerName, so DRC finds the Design Rules Check
        /// entry.
        /// </summary>
        public static Output GetOutputByName(string outputName)
        {
            foreach (Output output in OutputsEnum())
            {
                if (output.OutputerName.EqualsWith(outputName))
                {
                    return output;
                }
            }
            return null;
        }

        /// <summary>
        /// The cached list itself is returned, so a caller that adds or removes items changes what
        /// every later lookup searches. The add order below is the search order, so if two entries
        /// ever shared a Type or OutputerName, the earlier one would win.
        /// </summary>
        public static List<Output> OutputsEnum()
        {
            if (_allowedOutputsEnum == null)
            {
                // The list is built in one pass on the first call only, with 16 entries added.
                _allowedOutputsEnum = new List<Output>();
                _allowedOutputsEnum.Add(AdvPcb3DPrint);
                _allowedOutputsEnum.Add(AdvPcb3DVideo);
                _allowedOutputsEnum.Add(AssyTestPoint);
                _allowedOutputsEnum.Add(BOM);
                _allowedOutputsEnum.Add(DRC);
                _allowedOutputsEnum.Add(Drill);
                _allowedOutputsEnum.Add(ERC);
                _allowedOutputsEnum.Add(ExportSTEP);
                _allowedOutputsEnum.Add(Gerber);
                _allowedOutputsEnum.Add(GerberX2);
                _allowedOutputsEnum.Add(ODB);
                _allowedOutputsEnum.Add(IPC2581);
                _allowedOutputsEnum.Add(PcbPrint_PCB_Print);
                _allowedOutputsEnum.Add(PickPlace);
                _allowedOutputsEnum.Add(SaveDxf);
                _allowedOutputsEnum.Add(PROJECT_PDF);
            }

            return _allowedOutputsEnum;
        }

    }
}
