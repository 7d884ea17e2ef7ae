/*
 * Contract for showing messages and asking questions. Yes/no and OK/cancel prompts return bool,
 * the three-way prompt returns a UserChoice, and error prompts accept either text or a resource
 * id.
 */
using SolidworksPCBCommon.Helpers;
using System;

namespace SolidworksPCBCommon.Interfaces
{
    public interface IUserInteractionProvider
    {
        void ShowInfo(string message);
        void ShowError(string message);
        void ShowError(Exception exception);
        void ShowWarn(string message);
        bool AskUserYesNo(string message);
        bool AskUserOkCancel(string message);
        UserChoice AskUserYesNoCancel(string message);
        bool AskUserAboutError(string errorMessageOrResourceId, string errorDetails, bool showWarning = false);
    }
}
