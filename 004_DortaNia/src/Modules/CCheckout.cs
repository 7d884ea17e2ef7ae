using System;
using System.Runtime.InteropServices;
using GarleVo.SWPCB;

namespace DortaNia.Modules
{
  [ComVisible(false)]
  public class CCheckout
  {
    public static void Checkout()
    {
      CUtilities.logMethodStart(1);
      try
      {
        // Checkout needs a project that is already checked in. The vault named in its metadata is
        // connected before the state check.
        ProjectArchive activeProjectAndCheckLink = IntegrationLogic.GetActiveProjectAndCheckLink(true);
        if (activeProjectAndCheckLink == null)
          return;
        if (!IntegrationLogic.connect(activeProjectAndCheckLink.Project, null))
          return;
        if (IntegrationLogic.IsFileDeletedFromPDM(activeProjectAndCheckLink))
        {
          CGlobal.UiProvider.ShowError("Project archive has been deleted from SWPDM.");
          // A deleted archive has its vault link metadata cleared in memory. It is not saved here.
          activeProjectAndCheckLink.Project.ClearMetadata();
        }
        else
        {
          // The state is read again so the reservation check reflects the vault as of now.
          CGlobal.xplmSwPdm.GetFileStateFromPdm(activeProjectAndCheckLink);
          if (activeProjectAndCheckLink.ReservedInPlm)
            CGlobal.UiProvider.ShowWarn("Operation is not possible." + Environment.NewLine + "Project container file already checked out by user " + activeProjectAndCheckLink.ReservedByUser);
          else
            CGlobal.xplmSwPdm.CheckoutFile(activeProjectAndCheckLink, true);
        }
      }
      finally
      {
        CUtilities.logMethodEnd(1);
      }
    }
  }
}
