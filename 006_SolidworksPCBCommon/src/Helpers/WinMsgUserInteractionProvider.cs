/*
 * Shows messages and questions in Windows Forms message boxes and maps the DialogResult to a
 * UserChoice. When InteractiveMode is off, no box appears and each method returns a fixed answer
 * (OK, true or Yes). Texts for error reports come from the injected resource provider.
 */
using System;
using System.Windows.Forms;
using SolidworksPCBCommon;
using SolidworksPCBCommon.Interfaces;

namespace SolidworksPCBCommon.Helpers
{
    public class WinMsgUserInteractionProvider : IUserInteractionProvider
    {
        string TITLE;
        IResourceProvider _resourceProvider;

        public bool InteractiveMode { get; set; }

        public WinMsgUserInteractionProvider(IResourceProvider resourceProvider, bool interactive = true)
        {
            InteractiveMode = interactive;
            _resourceProvider = resourceProvider;
        }


        /// <summary>
        /// Returns OK whenever not interactive, whatever buttons were asked for. A title argument
        /// overrides TITLE.
        /// </summary>
        public UserChoice ShowMessage(string message, MessageBoxButtons btns, MessageBoxIcon icon, string title = null)
        {
            if (!InteractiveMode)
            {
                return UserChoice.OK;
            }
            return ConvertToUserChoice(MessageBox.Show(message, title == null ? TITLE : title, btns, icon));
        }

        /// <inheritdoc />
        public void ShowInfo(string message)
        {
            ShowMessage(message, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        /// <inheritdoc />
        public void ShowError(string message)
        {
            ShowMessage(message, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        public void ShowError(Exception exception)
        {
            var msg = exception.Message;

            // Builds resource text "0021", a blank line, then the exception's own Message. Inner
            // exception messages are not included.
            var fullError = String.Format("{0}{1}{1}{2}", _resourceProvider.GetString("0021"), Environment.NewLine, msg);
            this.ShowError(fullError);

        }

        /// <inheritdoc />
        public void ShowWarn(string message)
        {
            // Always uses the fixed title "Warning".
            ShowMessage(message, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, "Warning");
        }

        /// <inheritdoc />
        public bool AskUserYesNo(string message)
        {
            // Needed because ShowMessage's non-interactive OK would not equal Yes, so without it
            // this would return false.
            if (!InteractiveMode)
            {
                return true;
            }
            return ShowMessage(message, MessageBoxButtons.YesNo, MessageBoxIcon.Question, "Confirmation") == UserChoice.Yes;
        }

        /// <inheritdoc />
        public bool AskUserOkCancel(string message)
        {
            // Here ShowMessage's non-interactive OK would also give true; the check only returns
            // early.
            if (!InteractiveMode)
            {
                return true;
            }
            return ShowMessage(message, MessageBoxButtons.OKCancel, MessageBoxIcon.Question, "Confirmation") == UserChoice.OK;
        }

        /// <inheritdoc />
        public UserChoice AskUserYesNoCancel(string message)
        {
            // Returns Yes rather than the OK that ShowMessage would give when not interactive.
            if (!InteractiveMode)
            {
                return UserChoice.Yes;
            }
            return ShowMessage(message, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning, "Confirmation");
        }

        public bool AskUserAboutError(string errorMessageOrResourceId, string errorDetails, bool showWarning = false)
        {
            // if _resources provider does not contain message with such messageID, use original message.
            var localizedPart = _resourceProvider.GetString(errorMessageOrResourceId);
            // An empty or whitespace lookup result means the argument is used as literal text.
            if (String.IsNullOrWhiteSpace(localizedPart))
            {
                localizedPart = errorMessageOrResourceId;
            }
            string message = localizedPart +
                       Environment.NewLine +
                       errorDetails +
                       Environment.NewLine +
                       _resourceProvider.GetString("ProceedOrCancel");

            // Not interactive, ShowMessage gives OK, so this returns true and the caller proceeds.
            return ShowMessage(message, MessageBoxButtons.OKCancel, showWarning ? MessageBoxIcon.Warning : MessageBoxIcon.Error) == UserChoice.OK;
        }

        private UserChoice ConvertToUserChoice(DialogResult dlgResult)
        {
            switch (dlgResult)
            {
                case DialogResult.OK:
                    return UserChoice.OK;
                case DialogResult.Cancel:
                    return UserChoice.Cancel;
                case DialogResult.Yes:
                    return UserChoice.Yes;
                case DialogResult.No:
                    return UserChoice.No;
                default:
                    // Abort, Retry, Ignore and None all map to UserChoice.None.
                    return UserChoice.None;
            }

        }
    }
}
