/*
 * Answers returned by AskUserYesNoCancel in the user-interaction interface.
 */
using System.Windows.Forms;

namespace SolidworksPCBCommon.Helpers
{
    public enum UserChoice
    {
        OK,
        Cancel,
        Yes,
        No,
        Abort,
        None
    }

}
