/*
 * Checks out the active project's archive file from the vault after confirming the link and the
 * connection. When the archive is gone from the vault, it reports this and clears the project
 * metadata. When the archive is already reserved, it names the holder instead of checking out.
 */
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
        ProjectArchive projectArchive = IntegrationLogic.GetActiveProjectAndCheckLink(true);
        if (projectArchive == null)
          return;
        if (!IntegrationLogic.connect(projectArchive.Project, null))
          return;
        if (IntegrationLogic.IsFileDeletedFromPDM(projectArchive))
        {
          CGlobal.UiProvider.ShowError("Project archive has been deleted from SWPDM.");
          projectArchive.Project.ClearMetadata();
        }
        else
        {
          // Refreshes the vault state so that ReservedInPlm and ReservedByUser are current.
          CGlobal.xplmSwPdm.GetFileStateFromPdm(projectArchive);
          if (projectArchive.ReservedInPlm)
            CGlobal.UiProvider.ShowWarn("Operation is not possible." + Environment.NewLine + "Project container file already checked out by user " + projectArchive.ReservedByUser);
          else
            CGlobal.xplmSwPdm.CheckoutFile(projectArchive, true);
        }
      }
      finally
      {
        CUtilities.logMethodEnd(1);
      }
    }
  }
}
