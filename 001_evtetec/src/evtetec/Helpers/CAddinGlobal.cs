/*
 * Holds process-wide state for the add-in commands: Init builds the user-interaction provider and
 * the utilities object, loads the XML configuration, and remembers success so later calls return
 * at once.
 */
using System;

using SolidworksPCBCommon.Interfaces;
using SolidworksPCBCommon.Helpers;

using SolmeTro;
using CalroTec;

namespace evtetec.Helpers
{
    /// <summary>
    /// Provides common and global state to the add-in commands
    /// </summary>
    public static class CAddinGlobal
    {
        public static CXPlmComApplication xplmApp;

        /// <summary>
        /// Initialization routines
        /// </summary>
        public static bool Init(bool interactiveMode = true)
        {
            // After one success, the interactiveMode argument of later calls has no effect.
            if (_initialized)
            {
                return true;
            }

            try
            {
                UiProvider = new WinMsgUserInteractionProvider(new XPLMResourceProvider(), interactiveMode);
                xplmUtil = new CXPlmUtilitiesClass();
                xplmUtil.ReadXmlConfigurationFiles();

                _initialized = true;
            }
            catch (Exception ex)
            {
                // A failed run leaves the flag false, so the next call repeats every step and
                // replaces UiProvider.
                _initialized = false;
                UiProvider?.ShowError(ex);
            }

            return _initialized;
        }


        private static bool _initialized;
        public static IUserInteractionProvider UiProvider;
        public static IXPlmUtilities xplmUtil;
    }
}
