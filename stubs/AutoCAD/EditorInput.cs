// Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput: the editor's prompts (answered from the host's
// console input), messages, commands run from code (the private RunCommand that 005 reaches by reflection),
// and the drag jig (one picked point "x,y[,z]").
using System;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using AcadStandIn;

namespace Autodesk.AutoCAD.EditorInput
{
    public enum PromptStatus { None = 5000, Modeless = 5027, Other = 5028, OK = 5100, Keyword = -5005, Cancel = -5002, Error = -5001 }
    public enum SamplerStatus { OK = 0, NoChange = 1, Cancel = 2 }

    [Flags]
    public enum UserInputControls { Accept3dCoordinates = 0x80, NoZeroResponseAccepted = 2, NoNegativeResponseAccepted = 4, NullResponseAccepted = 1 }

    public class PromptOptions
    {
        public string Message { get; set; }
        protected PromptOptions(string message) { Message = message; }
    }

    public class PromptStringOptions : PromptOptions
    {
        public PromptStringOptions(string message) : base(message) { }
        public bool AllowSpaces { get; set; }
        public string DefaultValue { get; set; }
        public bool UseDefaultValue { get; set; }
    }

    public class PromptResult
    {
        internal PromptResult(PromptStatus status, string text) { Status = status; StringResult = text; }
        public PromptStatus Status { get; }
        public string StringResult { get; }
    }

    public class PromptPointResult : PromptResult
    {
        internal PromptPointResult(PromptStatus status, Point3d value) : base(status, null) { Value = value; }
        public Point3d Value { get; }
    }

    public class JigPromptPointOptions : PromptOptions
    {
        public JigPromptPointOptions() : base("") { }
        public JigPromptPointOptions(string message) : base(message) { }
        public UserInputControls UserInputControls { get; set; }
    }

    public class JigPrompts
    {
        private readonly Editor editor;
        internal JigPrompts(Editor editor) { this.editor = editor; }
        /// <summary>
        /// UserInputControls is not read here; AutoCAD applies it to the point input.
        /// </summary>
        public PromptPointResult AcquirePoint(JigPromptPointOptions options) => editor.ReadPoint(options.Message);
    }

    public abstract class Jig
    {
        protected abstract SamplerStatus Sampler(JigPrompts prompts);
        protected abstract bool Update();
        internal SamplerStatus DoSample(JigPrompts prompts) => Sampler(prompts);
        internal bool DoUpdate() => Update();
    }

    public abstract class EntityJig : Jig
    {
        protected EntityJig(Entity entity) { Entity = entity; }
        protected Entity Entity { get; }
    }

    public class Editor
    {
        internal Editor(Document document) { Document = document; }
        public Document Document { get; }

        public PromptResult GetString(string message) => GetString(new PromptStringOptions(message));
        public PromptResult GetString(PromptStringOptions options)
        {
            Host.Out.Write(options.Message);
            // AllowSpaces is not read: the whole line, spaces included, is the answer, where
            // AutoCAD ends the input at a space unless AllowSpaces is set.
            string answer = Host.ReadAnswer();
            if (answer == null || answer == "^C") return new PromptResult(PromptStatus.Cancel, "");
            if (answer.Length == 0 && options.UseDefaultValue) answer = options.DefaultValue ?? "";
            return new PromptResult(PromptStatus.OK, answer);
        }

        public void WriteMessage(string message, params object[] parameter) =>
            Host.Out.Write(parameter == null || parameter.Length == 0 ? message : string.Format(message, parameter));

        internal PromptPointResult ReadPoint(string message)
        {
            Host.Out.Write(message);
            string answer = Host.ReadAnswer();
            double[] c = answer == null ? null : answer.Split(',').Select(x => double.TryParse(x.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out double v) ? v : double.NaN).ToArray();
            if (c == null || c.Length < 2 || c.Any(double.IsNaN)) return new PromptPointResult(PromptStatus.Cancel, Point3d.Origin);
            return new PromptPointResult(PromptStatus.OK, new Point3d(c[0], c[1], c.Length > 2 ? c[2] : 0));
        }

        /// <summary>Drags the jig: the next input is the point picked.</summary>
        public PromptResult Drag(Jig jig)
        {
            // The sampler and Update each run once, and any status but Cancel gives OK; AutoCAD
            // samples again on each cursor move until a point is picked.
            SamplerStatus s = jig.DoSample(new JigPrompts(this));
            if (s == SamplerStatus.Cancel) return new PromptResult(PromptStatus.Cancel, "");
            jig.DoUpdate();
            return new PromptResult(PromptStatus.OK, "");
        }

        public void Regen() { }
        public void UpdateScreen() { }

        /// <summary>Runs a command with its answers at once, as typed.</summary>
        public PromptStatus Command(params object[] parameter) => RunCommand(parameter);

        private PromptStatus RunCommand(object[] args)
        {
            if (args == null || args.Length == 0) return PromptStatus.None;
            return Host.RunCommand(args.Select(a => Convert.ToString(a, CultureInfo.InvariantCulture)).ToArray()) ? PromptStatus.OK : PromptStatus.Error;
        }
    }
}
