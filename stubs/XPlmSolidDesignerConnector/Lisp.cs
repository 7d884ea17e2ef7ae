// Stand-in support for CSolidDesignerClass.SendCommand (stand-in for the SolidDesigner connector): reads the Lisp forms the
// script engine sends and does their work on the session of CSolidDesigner.cs. xplm::xplm_executeFromPDMPClient calls the
// named script engine back through the framework's RunMacro, one field per keyword (:Model_full_name -> ModelFullName).
// A function the session does not know raises an error, as the modeller's Lisp would.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using CalroTec;

namespace XPlmSolidDesignerConnector
{
    internal sealed class Sym
    {
        public readonly string Name;
        public Sym(string name) { Name = name; }
        public override string ToString() => Name;
    }

    internal static class Lisp
    {
        internal static bool Busy, Raised, DisplayHidden;
        internal static int BrowserRebuilds, UndoMaxBack;
        internal static readonly Dictionary<string, object> Variables = new Dictionary<string, object>();

        public static List<object> Read(string text)
        {
            var forms = new List<object>();
            int i = 0;
            while (Skip(text, ref i)) forms.Add(ReadForm(text, ref i));
            return forms;
        }

        private static bool Skip(string t, ref int i)
        {
            while (i < t.Length && (char.IsWhiteSpace(t[i]) || t[i] == ';'))
                if (t[i] == ';') while (i < t.Length && t[i] != '\n') i++;
                else i++;
            return i < t.Length;
        }

        private static object ReadForm(string t, ref int i)
        {
            char c = t[i];
            if (c == '(')
            {
                var list = new List<object>();
                for (i++; ; )
                {
                    if (!Skip(t, ref i)) throw new FormatException("missing ) in " + t);
                    if (t[i] == ')') { i++; return list; }
                    list.Add(ReadForm(t, ref i));
                }
            }
            if (c == ')') throw new FormatException("unexpected ) in " + t);
            if (c == '"')
            {
                var sb = new StringBuilder();
                for (i++; i < t.Length && t[i] != '"'; i++)
                {
                    if (t[i] == '\\') i++;
                    if (i < t.Length) sb.Append(t[i]);
                }
                if (i >= t.Length) throw new FormatException("unterminated string in " + t);
                i++;
                return sb.ToString();
            }
            int start = i;
            while (i < t.Length && !char.IsWhiteSpace(t[i]) && "()\";".IndexOf(t[i]) < 0) i++;
            // Everything that is neither a list nor a string becomes a lower-cased symbol here,
            // numbers and quoted forms included. A Common Lisp reader would give numbers, (quote
            // ...) forms for a leading quote, and upper-case symbol names.
            return new Sym(t.Substring(start, i - start).ToLowerInvariant());
        }

        /// <summary>The keyword arguments of a call, keys without the colon.</summary>
        private static Dictionary<string, object> Keywords(List<object> args)
        {
            var d = new Dictionary<string, object>();
            for (int i = 0; i < args.Count; i++)
                if (args[i] is Sym s && s.Name.StartsWith(":"))
                    d[s.Name.Substring(1)] = i + 1 < args.Count ? args[++i] : null;
            return d;
        }

        private static string Text(object o) => o is Sym s ? s.Name : Convert.ToString(o, CultureInfo.InvariantCulture);

        private static Parcel Drawing() => CSolidDesignerClass.Drawing ?? throw new InvalidOperationException("no drawing is active");

        public static void Eval(object form)
        {
            if (!(form is List<object> list) || list.Count == 0 || !(list[0] is Sym fn)) throw new FormatException("not a call: " + form);
            List<object> args = list.Skip(1).ToList();
            Dictionary<string, object> keys = Keywords(args);
            switch (fn.Name)
            {
                case "g-browser::rebuild-browser-tree": BrowserRebuilds++; break;
                case "frame2::set-cursor-busy": Busy = true; break;
                case "frame2::set-cursor-interactive": Busy = false; break;
                case "oli::sd-raise-application": Raised = true; break;
                case "display": DisplayHidden = keys.ContainsKey("hide"); break;
                // Only ~% is expanded, and only the last argument is printed, to the console,
                // whatever the destination. Common Lisp's format also applies directives such as
                // ~a to the arguments after the control string, and returns a string for a nil
                // destination.
                case "format": Console.Write(Text(args.Last()).Replace("~%", Environment.NewLine)); break;
                // The value is kept as read, not evaluated, and only the first pair is taken.
                // Common Lisp's setq evaluates each value form and accepts several variable and
                // value pairs.
                case "setq": Variables[Text(args[0])] = args[1] is Sym v && v.Name == "nil" ? null : args[1]; break;
                case "undo": UndoMaxBack = int.Parse(Text(keys["max_back"]), CultureInfo.InvariantCulture); break;
                case "delete_3d":
                    if (keys.ContainsKey("all_at_top")) CSolidDesignerClass.Top.Clear();
                    break;
                case "am_drawing_delete": Drawing(); CSolidDesignerClass.Drawing = null; break;
                case "am_drawing_rename":
                    Parcel d = Drawing();
                    d.FileName = d.Path = Text(keys["new_name"]) + ".mi";
                    d.Modified = true;
                    break;
                case "xplm::set-anno-attribute": Drawing().Attributes[CSolidDesignerClass.Key("XPLM", Text(args[0]))] = Text(args[1]); break;
                case "xplm::set-anno-readonly-flag": Drawing().ReadOnly = !(args[0] is Sym f && f.Name == "nil"); break;
                case "xplm::remove-all-db-modify-flags-below":
                    foreach (Parcel q in CSolidDesignerClass.Resolve(Text(args[0])).Tree()) q.Modified = false;
                    break;
                case "xplm::xplm_executefrompdmpclient": ExecuteFromPDMPClient(keys); break;
                default: throw new InvalidOperationException("unknown function " + fn.Name);
            }
        }

        private static void ExecuteFromPDMPClient(Dictionary<string, object> keys)
        {
            IParameterList input = new CParameterListClass(), output = new CParameterListClass();
            foreach (var kv in keys.Where(k => k.Key != "scriptengineid" && k.Key != "scriptenginecallback"))
                input.FieldCollection.AddField(string.Concat(kv.Key.Split('_').Select(w => w.Length == 0 ? w : char.ToUpperInvariant(w[0]) + w.Substring(1))), Text(kv.Value));
            new SolmeTro.CXPlmUtilitiesClass().RunMacro(Text(keys["scriptengineid"]), Text(keys["scriptenginecallback"]), ref input, ref output);
            string error = output.FieldCollection.getItemByName2("ErrorMessage");
            if (error.Length > 0) Console.WriteLine(error);
        }
    }
}
