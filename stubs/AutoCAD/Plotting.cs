// Stand-in for AutoCAD's Autodesk.AutoCAD.PlottingServices: the publish engine writes the plot file, a plain
// text file with one line per sheet (layout, device, media, plot type, scale), named as the caller asks
// (".pdf" added for a PDF device when no extension is given).
using System;
using System.Collections.Generic;
using System.IO;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.PlottingServices
{
    /// <summary>
    /// The progress dialog opens no window and its begin and end calls do nothing, and the engine's
    /// graphics and page-end steps are empty, so no device or plotter is ever driven. Only the
    /// per-sheet text lines are produced, and MatchingPolicy and PlotPageInfo have no effect on
    /// them.
    /// </summary>
    public enum ProcessPlotState { NotPlotting = 0, ForegroundPlotting = 1, BackgroundPlotting = 2 }
    public enum MatchingPolicy { MatchDisabled = 0, MatchEnabled = 1, MatchEnabledCustom = 2, MatchEnabledTmpCustom = 3 }
    public enum PlotMessageIndex { DialogTitle = 0, CancelJobButtonMessage = 1, CancelSheetButtonMessage = 2, MessageCanceling = 3, MessageCancelingCurrentSheet = 4, SheetSetProgressCaption = 5, SheetProgressCaption = 6, Status = 7, SheetName = 8 }

    public class PlotInfo
    {
        public ObjectId Layout { get; set; }
        public PlotSettings OverrideSettings { get; set; }
        internal bool Validated;
    }

    public class PlotInfoValidator
    {
        public MatchingPolicy MediaMatchingPolicy { get; set; }
        public void Validate(PlotInfo info)
        {
            // Only checks that the layout id opens as a Layout and throws InvalidLayout otherwise.
            // No device or media is matched, whatever MediaMatchingPolicy holds, unlike AutoCAD's
            // validator, which resolves the settings against the plot device.
            if (info.Layout.IsNull || !(info.Layout.GetObject(OpenMode.ForRead) is Layout)) throw new Runtime.Exception(Runtime.ErrorStatus.InvalidLayout);
            info.Validated = true;
        }
    }

    public class PlotPageInfo { }

    public class PlotProgressDialog : IDisposable
    {
        private readonly Dictionary<PlotMessageIndex, string> messages = new Dictionary<PlotMessageIndex, string>();
        public PlotProgressDialog(bool isPreview, int numberOfSheets, bool showCancelSheetButton) { }
        public void set_PlotMsgString(PlotMessageIndex index, string value) => messages[index] = value;
        public string get_PlotMsgString(PlotMessageIndex index) => messages.TryGetValue(index, out string v) ? v : "";
        public int LowerPlotProgressRange { get; set; }
        public int UpperPlotProgressRange { get; set; }
        public int PlotProgressPos { get; set; }
        public int LowerSheetProgressRange { get; set; }
        public int UpperSheetProgressRange { get; set; }
        public int SheetProgressPos { get; set; }
        public bool IsVisible { get; set; }
        public void OnBeginPlot() { }
        public void OnEndPlot() { }
        public void OnBeginSheet() { }
        public void OnEndSheet() { }
        public void Dispose() { }
    }

    public class PlotEngine : IDisposable
    {
        private readonly List<string> sheets = new List<string>();
        private string file;
        internal PlotEngine() { }
        public void BeginPlot(PlotProgressDialog dialog, object parameters) => PlotFactory.ProcessPlotState = ProcessPlotState.ForegroundPlotting;
        /// <summary>
        /// The copies count and parameters are ignored, so one file is written whatever copies
        /// holds, unlike AutoCAD, which plots that many copies.
        /// </summary>
        public void BeginDocument(PlotInfo info, string documentName, object parameters, int copies, bool plotToFile, string fileName)
        {
            file = plotToFile ? fileName : null;
            sheets.Clear();
            sheets.Add("Document: " + documentName);
        }
        public void BeginPage(PlotPageInfo page, PlotInfo info, bool lastPage, object parameters)
        {
            var layout = (Layout)info.Layout.GetObject(OpenMode.ForRead);
            PlotSettings ps = info.OverrideSettings ?? layout;
            sheets.Add("Sheet: " + layout.LayoutName + "; Device: " + ps.PlotConfigurationName + "; Media: " + ps.CanonicalMediaName
                + "; PlotType: " + ps.PlotType + "; Scale: " + (ps.UseStandardScale ? ps.StdScaleType.ToString() : "Custom") + "; Centered: " + ps.PlotCentered);
            if (file != null && Path.GetExtension(file).Length == 0 && ps.PlotConfigurationName.IndexOf("PDF", StringComparison.OrdinalIgnoreCase) >= 0) file += ".pdf";
        }
        public void BeginGenerateGraphics(object parameters) { }
        public void EndGenerateGraphics(object parameters) { }
        public void EndPage(object parameters) { }
        public void EndDocument(object parameters)
        {
            if (file != null) File.WriteAllLines(file.Replace('\\', Path.DirectorySeparatorChar), sheets);
        }
        public void EndPlot(object parameters) => PlotFactory.ProcessPlotState = ProcessPlotState.NotPlotting;
        public void Dispose() => PlotFactory.ProcessPlotState = ProcessPlotState.NotPlotting;
    }

    public static class PlotFactory
    {
        public static ProcessPlotState ProcessPlotState { get; internal set; }
        public static PlotEngine CreatePublishEngine() => new PlotEngine();
    }
}
