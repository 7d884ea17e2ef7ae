/*
 * Builds the suite's About text and shows it in a modal fixed-size window, and offers a modal
 * message box that returns the pressed button and check box states. The About text names the
 * product, the dialog assembly's version, the root folder and the suite assemblies loaded from the
 * install folder. The message box builds its form per call, shows it and collects results into a
 * dictionary before the form is disposed.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using SolmeTro;

namespace XPlmComDialogs
{
    /// <summary>The suite's About dialog: product, version, root folder and the loaded suite assemblies (modal).</summary>
    public class CXPlmAboutDlg
    {
        /// <summary>The dialog's text; app (the suite application object) supplies the product name (property ProductName).</summary>
        public string GetText(object app)
        {
            // The product name comes from the application object when it implements
            // IXPlmApplication and returns a value, else from the configuration, else the literal
            // fallback.
            string product = (app as IXPlmApplication)?.GetProperty("ProductName") ?? XPlmConfiguration.GetProperty("ProductName") ?? "Back end";
            Assembly caller = Assembly.GetCallingAssembly();
            var lines = new List<string>
            {
                product,
                "Version " + typeof(CXPlmAboutDlg).Assembly.GetName().Version,
                "Root folder: " + XPlmConfiguration.RootDir,
                ""
            };
            // Only non-dynamic assemblies whose file path starts with the install folder, compared
            // case-insensitively, are listed, one "Name Version" line each, sorted as text after
            // the blank separator line.
            lines.AddRange(AppDomain.CurrentDomain.GetAssemblies()
                .Where(a => !a.IsDynamic && a.Location.StartsWith(XPlmConfiguration.InstallDir, StringComparison.OrdinalIgnoreCase))
                .Select(a => a.GetName().Name + " " + a.GetName().Version).OrderBy(s => s));
            return string.Join(Environment.NewLine, lines);
        }

        public void Show(object app)
        {
            using (var form = new Form { Text = "About", Size = new Size(460, 360), StartPosition = FormStartPosition.CenterScreen, FormBorderStyle = FormBorderStyle.FixedDialog, MinimizeBox = false, MaximizeBox = false })
            {
                var text = new TextBox { Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Vertical, Dock = DockStyle.Fill, Text = GetText(app) };
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
                // The Fill text box goes in first and the Bottom button after it, so the button
                // claims the bottom edge and the text box takes the space above it.
                form.Controls.Add(text);
                form.Controls.Add(ok);
                // Enter presses OK, whose DialogResult closes the modal form; the using block then
                // disposes it.
                form.AcceptButton = ok;
                form.ShowDialog();
            }
        }
    }
}

namespace com.fenratra.BelteDor.UserControls
{
    /// <summary>A message box with optional check boxes (modal).</summary>
    public static class XPlmMessageBox
    {
        /// <summary>
        /// Shows text with OK/Cancel (Yes/No when yesNo) and one check box per entry of checkBoxes (key, caption).
        /// Returns "IsOK" (the positive button was pressed) and each check box's key with its state.
        /// </summary>
        public static Dictionary<string, bool> Show(string text, string title, bool yesNo, Dictionary<string, string> checkBoxes, int defaultButton = 0, IntPtr owner = default(IntPtr))
        {
            var result = new Dictionary<string, bool>();
            using (var form = new Form { Text = title ?? "", StartPosition = FormStartPosition.CenterScreen, FormBorderStyle = FormBorderStyle.FixedDialog, MinimizeBox = false, MaximizeBox = false, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink })
            {
                var panel = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true, Padding = new Padding(12) };
                panel.Controls.Add(new Label { Text = text ?? "", AutoSize = true, MaximumSize = new Size(500, 0) });
                var boxes = new Dictionary<string, CheckBox>();
                // A null checkBoxes is treated as empty, giving just the text and the two buttons.
                foreach (var kv in checkBoxes ?? new Dictionary<string, string>())
                {
                    var box = new CheckBox { Text = kv.Value, AutoSize = true };
                    boxes[kv.Key] = box;
                    panel.Controls.Add(box);
                }
                var buttons = new FlowLayoutPanel { FlowDirection = FlowDirection.LeftToRight, AutoSize = true };
                var yes = new Button { Text = yesNo ? "Yes" : "OK", DialogResult = DialogResult.OK };
                var no = new Button { Text = yesNo ? "No" : "Cancel", DialogResult = DialogResult.Cancel };
                buttons.Controls.Add(yes);
                buttons.Controls.Add(no);
                panel.Controls.Add(buttons);
                form.Controls.Add(panel);
                // A defaultButton of 1 makes Enter press the negative button; any other value
                // makes it press the positive one.
                form.AcceptButton = defaultButton == 1 ? no : yes;
                // Esc or closing the window yields Cancel, so IsOK ends up false in those cases.
                form.CancelButton = no;
                // A zero handle shows the dialog with no explicit owner.
                IWin32Window ownerWindow = owner == IntPtr.Zero ? null : NativeWindow.FromHandle(owner);
                result["IsOK"] = form.ShowDialog(ownerWindow) == DialogResult.OK;
                // Check box states are read after ShowDialog returns but before the form is
                // disposed, whichever button closed it.
                foreach (var kv in boxes) result[kv.Key] = kv.Value.Checked;
            }
            return result;
        }
    }
}
