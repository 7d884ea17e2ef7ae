/*
 * Manages the lifetime of the shared application with a user count. Each successful
 * initApplication adds one user and each releaseApplication removes one, and reaching zero
 * destroys the application. Failures in either method go through errorhandler instead of being
 * thrown, and the caller sees only a false result.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace XPlmCopyCustomerScriptEngine
{
    internal sealed class MUtilities
    {
        /// <summary>
        /// Counts the engines currently holding the application. For example, two engines give 2;
        /// the first release leaves 1 and keeps the application, and the second reaches 0 and
        /// destroys it.
        /// </summary>
        private static int appUserCount;
        #region "Error Management"

        public static void errorhandler()
        {
            // Reads the Visual Basic Err object, which callers fill with
            // ProjectData.SetProjectError before calling here.
            if (Information.Err().Number != 0)
            {
                var errDesc = Information.Err().Description;

                if (MGlobal.errorHandlerType == 0L)
                {
                    Interaction.MsgBox(errDesc, MsgBoxStyle.Information, "Exception message");
                }
                if (MGlobal.errorHandlerType == 1L)
                {
                    MGlobal.errorMessage = errDesc;
                }

                // Clear error
                Information.Err().Clear();
            }
        }

        #endregion

        #region Initialization

        public static bool initApplication()
        {
            bool initApplication = false;
            
            ProjectData.ClearProjectError();

            try
            {
                // Initialize XplmCom
                var xplmCls = new SolmeTro.CXPlmClassFactory();

                // Only the first caller creates the application; PostAction_initApplication may
                // later replace it with the host's object.
                if (MGlobal.xplmApp == null)
                    MGlobal.xplmApp = xplmCls.Create();

                // The logger is created once and kept, since releaseApplication never clears it.
                if (MGlobal.xplmLogger == null)
                {
                    MGlobal.xplmLogger = new XPlmComLog.LogManager();
                    MGlobal.xplmLogger?.RegisterName(MGlobal.xplmLoggerTag, "XPlmCopyCustomerScriptEngine");

                    CalroTec.CFieldCollection infoFields = new CalroTec.CFieldCollection();
                    MGlobal.xplmLogger?.Create(infoFields);
                }
                    
                // The user is counted only after everything above succeeds, so a failed init adds
                // no user.
                appUserCount++;
                initApplication = true;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                errorhandler();
                ProjectData.ClearProjectError();
            }

            return initApplication;
        }

        /// <summary>
        /// When the last user releases, calls Destroy on a new factory object and then drops the
        /// shared reference, so the next initApplication creates a fresh application.
        /// </summary>
        public static bool releaseApplication()
        {
            bool releaseApplication = false;
            
            ProjectData.ClearProjectError();

            try
            {
                // A release with the count already at 0 leaves it at 0 and still runs the destroy
                // branch.
                if (appUserCount > 0)
                    appUserCount--;
                if (appUserCount == 0)
                {
                    var xplmCls = new SolmeTro.CXPlmClassFactory();
                    xplmCls.Destroy();
                    MGlobal.xplmApp = null;
                }

                releaseApplication = true;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                errorhandler();
                ProjectData.ClearProjectError();
            }

            return releaseApplication;

        }

        #endregion
    }
}
