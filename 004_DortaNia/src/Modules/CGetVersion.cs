/*
 * Retrieves a stored version of the active project's archive from SWPDM, unpacks it into a
 * temporary folder and opens its PrjPcb file as a read-only project. GetVersion resolves the
 * active archive and connects, stops if the archive was deleted from the vault, then gets a
 * version number. After the CAD side opens the project, the archive is looked up again, and its
 * file list, metadata and read-only state are refreshed and saved.
 */
using System;
using System.IO;
using GarleVo;
using GarleVo.SWPCB;
using GarleVo.FenraTra;
using CalroTec;
using SolidworksPCBCommon;
using SolidworksPCBCommon.Helpers;

namespace DortaNia.Modules
{
    public static class CGetVersion
    {
        /// <summary>
        /// Every early return passes through the finally block, so the method-end log entry is
        /// always written; exceptions are not caught here and reach the caller.
        /// </summary>
        public static void GetVersion(bool getLatestMode = false)
        {
            CUtilities.logMethodStart();

            try
            {
                ProjectArchive pa = IntegrationLogic.GetActiveProjectAndCheckLink(true);
                if (pa == null)
                    return;

                if (!IntegrationLogic.connect(pa.Project))
                    return;

                if (IntegrationLogic.IsFileDeletedFromPDM(pa))
                {
                    CGlobal.UiProvider.ShowError("Project archive has been deleted from SWPDM.");
                    pa.Project.ClearMetadata();
                    return;
                }

                // Latest mode skips the dialog and passes 0 as the version; a negative dialog
                // result is treated as a user cancel.
                int version = getLatestMode ? 0 : CGlobal.xplmSwPdm.ShowFileVersionSelectionDlg(pa);
                if (version < 0)
                {
                    CUtilities.log(ETraceLevel.eTrace_Info, "Version was not selected. User Cancelled");
                    return;
                }

                CUtilities.log(ETraceLevel.eTrace_Info, $"Retrieving version {version}");

                string projectName = IntegrationLogic.GetProjectNameFromArchive(pa.PlmPath);
                string projectFolder = IntegrationLogic.GetTmpProjectFolder(version, projectName);
                CGlobal.xplmSwPdm.GetFileVersion(pa, projectFolder, version);

                // The path assumes GetFileVersion wrote the archive into projectFolder under
                // pa.PlmFileName, and the zip is extracted into that same folder.
                string archive = Path.Combine(projectFolder, pa.PlmFileName);
                CUtilities.log(ETraceLevel.eTrace_Info, $"Unpacking project archive {archive} to folder {projectFolder}");
                ZipHelper.UnZip(archive, projectFolder);

                // Only the top folder is searched. With several matches, the first one returned is
                // used, and Directory.GetFiles does not promise an order. With none, the user sees
                // an error and nothing is opened.
                string[] prjPcbfiles = Directory.GetFiles(projectFolder, "*.PrjPcb");
                if (prjPcbfiles.Length > 1)
                {
                    CUtilities.log(ETraceLevel.eTrace_Info, $"Multiple PrjPcb files in the project folder({string.Join(",", prjPcbfiles)}). Taking the first one: {prjPcbfiles[0]}");
                }
                else if (prjPcbfiles.Length == 0)
                {
                    CGlobal.UiProvider.ShowError("Project archive does not contain project file. Can not open.");
                    return;
                }
                string PrjPcbfile = prjPcbfiles[0];
                // The project file is renamed using the version number before opening, and the
                // returned path replaces the original one.
                PrjPcbfile = IntegrationLogic.RenameProjectToReadonlyName(PrjPcbfile, version);
                IXPlmDocument doc = CGlobal.xplmCAD.OpenProject(PrjPcbfile, true);
                if (doc == null)
                    return;

                // Files are marked read-only only after a successful open, so an open that returns
                // null leaves the extracted files writable.
                FilesHelper.SetFilesReadonlyFlag(projectFolder, true);

                var project = doc.ConvertToProject();
                // A project without a non-blank name counts as not opened, and the metadata steps
                // below are skipped.
                if ((project != null) && !string.IsNullOrWhiteSpace(project.Name))
                {
                    CUtilities.log(ETraceLevel.eTrace_Info, "Project version retrieved and opened");
                }
                else
                {
                    CUtilities.log(ETraceLevel.eTrace_Info, "Project is not opened");
                    return;
                }

                //update project file list
                pa = IntegrationLogic.GetActiveProjectAndCheckLink(false);  //now project archive is different
                // The second lookup passes false rather than true and replaces pa, so project now
                // comes from the newly opened project.
                project = pa.Project;
                CGlobal.xplmCAD.GetProjectFiles(pa);
                IntegrationLogic.UpdateProjectFilesFromMetadata(pa);
                // Readonly is set before the save call, so SaveProjectMetadata receives pa with
                // the refreshed file list and the read-only flag.
                project.Readonly = true;
                IntegrationLogic.SaveProjectMetadata(pa, CGlobal.CurrentVaultName);
            }
            finally
            {
                CUtilities.logMethodEnd();
            }
        }


    }
}
