/*
 * Opens the vault search rooted at the local vault folder once a connection succeeds. Exceptions
 * go to the shared error handler, and the method end is logged in finally.
 */
using SolidworksPCBCommon;
using System;

namespace DortaNia.Modules {
    public static class CSearch {
        public static void Search() {
            CUtilities.logMethodStart();
            try {
                if (!IntegrationLogic.connect()) {
                    return;
                }
                CGlobal.xplmSwPdm.ShowSearch(CGlobal.LocalVaultDir);
                return;
            } catch (Exception ex) {
                CUtilities.errorhandler(ex);
                return;
            } 
            finally {
                CUtilities.logMethodEnd();
            }
        }
    }
}
