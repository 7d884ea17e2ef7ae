/*
 * Lets the user browse SWPDM for a project archive, unpacks it into a temporary folder and opens
 * its PrjPcb file as a read-only project. Open connects first and builds an empty ProjectArchive
 * only to read the configured archive extension for the browse filter. It then follows the same
 * unpack, open, lock and metadata-save sequence as version retrieval, but without a version
 * number.
 */
using System.IO;
using GarleVo.SWPCB;
using GarleVo.FenraTra;
using CalroTec;
using SolidworksPCBCommon;
using SolidworksPCBCommon.Helpers;

namespace DortaNia.Modules
{
    [System.Runtime.InteropServices.ComVisible(false)]
    public class COpen
    {
        public static void Open()
        {
            CUtilities.logMethodStart();

            try
            {
                if (!IntegrationLogic.connect())
                    return;

                // This fresh ProjectArchive only provides the extension set by
                // SetObjectConfigRules. It is replaced by a lookup of the opened project at the
                // end.
                ProjectArchive pa = new ProjectArchive();
                IntegrationLogic.SetObjectConfigRules(pa);

                string extension = pa.Extension;
                // With an extension of abc, the filter becomes "Project Container|*.abc||".
                string filter = "Project Container|*." + extension + "||";
                string archive = CGlobal.xplmSwPdm.BrowseFile(filter);
                

                // A blank or whitespace path from the browse dialog is treated as a cancel.
                if (string.IsNullOrWhiteSpace(archive))
                {
                    CUtilities.log(ETraceLevel.eTrace_User, "User did not select an archive. Cancelling");
                    return;
                }

                string projectName = IntegrationLogic.GetProjectNameFromArchive(archive);
                // The folder name is derived from the archive path and the project name, not from
                // a chosen version.
                string projectFolder = IntegrationLogic.GetTmpProjectFolderNameWithPdmVersion(archive, projectName);

                CUtilities.log(ETraceLevel.eTrace_Info, $"Unpacking project archive {archive} to folder {projectFolder}");
                ZipHelper.UnZip(archive, projectFolder);

                // With several PrjPcb files, the first one returned is used, though
                // Directory.GetFiles does not promise an order. With none, the user sees an error
                // and nothing is opened.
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
                // No version number is passed to the rename here, unlike when a stored version is
                // retrieved.
                PrjPcbfile = IntegrationLogic.RenameProjectToReadonlyName(PrjPcbfile);
                IXPlmDocument doc = CGlobal.xplmCAD.OpenProject(PrjPcbfile, true);
                if (doc == null)
                    return;
                    
                // Files are locked only after a successful open, so an open that returns null
                // leaves the extracted files writable.
                FilesHelper.SetFilesReadonlyFlag(projectFolder, true);

                var project = doc.ConvertToProject();
                // A project without a non-blank name counts as not opened, and the metadata
                // refresh below is skipped.
                if ((project != null) && !string.IsNullOrWhiteSpace(project.Name))
                {
                    CUtilities.log(ETraceLevel.eTrace_Info, "Project opened");
                }
                else
                {
                    CUtilities.log(ETraceLevel.eTrace_Info, "Project is not opened");
                    return;
                }
                //add project files info
                pa = IntegrationLogic.GetActiveProjectAndCheckLink(false);  //now project archive is different
                // pa now comes from the lookup of the opened project, not from the empty archive
                // used for the extension.
                project = pa.Project;
                CGlobal.xplmCAD.GetProjectFiles(pa);
                IntegrationLogic.UpdateProjectFilesFromMetadata(pa);
                project.Readonly = true;
                IntegrationLogic.SaveProjectMetadata(pa, CGlobal.CurrentVaultName);
            }
            finally
            {
                // The finally block writes the method-end log entry on every return path and when
                // an exception propagates.
                CUtilities.logMethodEnd();
            }
        }


    }
}
