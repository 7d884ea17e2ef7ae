/*
 * Checks the active PCB project into the PDM vault. Save runs each stage in a fixed order: it
 * gates on the project link, read-only state, the vault connection and the vault configuration. It
 * then resolves or creates the project folder and gives every file a vault path. Next it lets the
 * user pick new files, generates outputs and BOM part links, and adds the new files. Last it backs
 * up the project archive, links the files to each other, maps attributes and checks everything in.
 * All stages share the ProjectArchive and its file objects, changing them in place, so later
 * stages depend on the PlmPath, PlmId and AddToVault values that earlier stages set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using SolmeTro;
using CalroTec;
using GarleVo.SWPCB;
using GarleVo.SWPCB.BOM;
using GarleVo.FenraTra;
using SolidworksPCBCommon.Configs;
using System.IO;
using SolidworksPCBCommon;
using SolidworksPCBCommon.Rules;

namespace DortaNia.Modules
{
    [ComVisible(false)]
    public static class  CSave
    {
        /// <summary>
        /// Errors from any stage are handed to CUtilities.errorhandler rather than rethrown.
        /// logMethodEnd runs in finally, so it is reached on every exit, including the early
        /// returns.
        /// </summary>
        public static void Save()
        {
            try
            {
                CUtilities.logMethodStart();

                // A null result ends the operation with no message from this method.
                ProjectArchive projectArchive = IntegrationLogic.GetActiveProjectAndCheckLink(false);
                if (projectArchive == null)
                    return;

                if (projectArchive.Project.Readonly)
                {
                    CGlobal.UiProvider.ShowWarn("Operation is not possible." + Environment.NewLine + "Project is opened from PDM as read only");
                    return;
                }

                if (!IntegrationLogic.connect(projectArchive.Project, null))
                    return;

                // This gate comes before the steps that call SwpcbConfig(false) and read its
                // General and Library sections, so those steps only run for a configured vault.
                if (SWPDMConfigManager.SwpcbConfig(true) == null)
                {
                    CGlobal.UiProvider.ShowWarn("Check in operation for the vault " + CGlobal.CurrentVaultName + " is not allowed." + Environment.NewLine + "This vault is not configured using SWPCB-SWPDM Administration Tool.");
                    return;
                }

                #region Parse project
                CGlobal.xplmCAD.GetProjectFiles(projectArchive);
                IntegrationLogic.UpdateProjectFilesFromMetadata(projectArchive);
                // The flag is captured before CheckFilesExistInPDM. If PlmId was set before that
                // call and is blank after it, the container is treated as deleted from the vault,
                // and the project is unlinked and its metadata cleared. Save then carries on as a
                // first check-in.
                bool archiveExistsAlreadyInPdm = !string.IsNullOrWhiteSpace(projectArchive.PlmId);
                List<ProjectFile> filesList = projectArchive.GetFilesList();
                IntegrationLogic.CheckFilesExistInPDM(filesList);
                if (archiveExistsAlreadyInPdm && string.IsNullOrWhiteSpace(projectArchive.PlmId))
                {
                    CGlobal.UiProvider.ShowWarn("Project container has been deleted from the vault");
                    projectArchive.Project.UnlinkFromPLM();
                    projectArchive.Project.ClearMetadata();
                }

                // Blocks the check-in when the container is reserved by anyone other than the
                // current user; a reservation by the current user lets it proceed.
                if (projectArchive.ReservedInPlm && !IntegrationLogic.IsFileCheckedOutByCurrentUser(projectArchive))
                {
                    CGlobal.UiProvider.ShowWarn("Operation is not possible." + Environment.NewLine +
                        "Project container file already checked out by user " + projectArchive.ReservedByUser);
                    return;
                }
                #endregion

                // The return value is discarded. What matters is the side effect of setting
                // project.PlmFolderId and PlmPath. If the folder cannot be resolved, those stay
                // empty, and SetPdmPathForFiles returns false so Save stops.
                GetProjectFolder(projectArchive.Project);

                CUtilities.log(INFORMATIONLEVEL.DEBUG, "attribute mapping PLM -> CAD started");
                IntegrationLogic.AttributeMappingPlmToCad(projectArchive.Project);
                CUtilities.log(INFORMATIONLEVEL.DEBUG, "attribute mapping PLM -> CAD is complete");

                if (!SetPdmPathForFiles(projectArchive))
                    return;

                CUtilities.log(INFORMATIONLEVEL.DEBUG, "Export of project data and adding new files started");
                // export project data, show dialog NEW and add (only new) files to PDM
                // edit ProjectArchive, PcbBoard, BomNode objects
                if (!ExportProjectDataAndAddFiles(projectArchive, filesList))
                {
                    // False means the user cancelled the add dialog or the missing-outputs prompt,
                    // or an exception was caught inside.
                    CUtilities.log(INFORMATIONLEVEL.DEBUG, "Add of files unsuccessfull. User Cancelled?");
                    return;
                }

                // update from pdm
                CGlobal.xplmSwPdm.GetFilesStateFromPdm(filesList);

                #region Pack metadata
                // Metadata is packed here, before the archive backup, and again as the last step
                // after links and check-in.
                IntegrationLogic.SaveProjectMetadata(projectArchive, CGlobal.CurrentVaultName);
                #endregion

                //export project file
                CreateProjectArchive(projectArchive);

                // Runs after the archive is built and after AddFiles has given new files vault
                // identities.
                IntegrationLogic.UpdateFilesInVault<ProjectFile>(filesList);

                CUtilities.log(INFORMATIONLEVEL.DEBUG, "Export of project data and adding new files is complete");

                // update references between files
                CUtilities.log(INFORMATIONLEVEL.DEBUG, "Updating of file references started");
                // Links are only created for objects that already have a PlmId, so this must
                // follow AddFiles. UpdatePdmLinksTree then pushes the CadLinks collected on the
                // in-memory objects to the vault.
                SetReferencesBetweenFiles(projectArchive, filesList);
                CGlobal.xplmSwPdm.UpdatePdmLinksTree(projectArchive);

                CUtilities.log(INFORMATIONLEVEL.DEBUG, "updating of file references is complete");

                CUtilities.log(INFORMATIONLEVEL.DEBUG, "attribute mapping CAD -> PLM started");
                // This is the reverse direction of the PLM -> CAD mapping done before the paths
                // were set.
                IntegrationLogic.AttributeMappingCadToPlm(projectArchive.Project);
                CUtilities.log(INFORMATIONLEVEL.DEBUG, "attribute mapping CAD -> PLM is complete");

                CUtilities.log(INFORMATIONLEVEL.DEBUG, "checkin of files started");
                CGlobal.xplmSwPdm.CheckInFiles(filesList, true);
                CUtilities.log(INFORMATIONLEVEL.DEBUG, "checkin of files is complete");

                IntegrationLogic.SaveProjectMetadata(projectArchive, CGlobal.CurrentVaultName);
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
            }
            finally
            {
                CUtilities.logMethodEnd();
            }
        }

        /// <summary>
        /// Resolves the vault folder for the project and stores its id, path and properties on the
        /// project. When PlmFolderId is already set, the lookup is by that id only. Otherwise a
        /// root folder is taken from a browse dialog or from the DefaultRootFolder rule, the
        /// evaluated subfolder and naming rules are appended, and the folder is created. Example:
        /// root C:\Vault\Projects, subfolder Boards and name P100 give
        /// C:\Vault\Projects\Boards\P100. Returns null on any failure, leaving the project fields
        /// unchanged.
        /// </summary>
        private static BaseIntegrationObject GetProjectFolder(Project project)
        {
            string projectFolderPath = null;
            String projectFolderId = project.PlmFolderId;
            if (project.PlmFolderId.IsEmpty())
            {
                BaseIntegrationObject projectFolderDetails = null;
                if (!SWPDMConfigManager.SwpcbConfig(false).General.UseDefaultRootFolder)
                {
                    projectFolderDetails = CGlobal.xplmSwPdm.BrowseFolder();
                }
                else
                {
                    // A relative rule value is taken as relative to the local vault directory, and
                    // an empty one means the vault directory itself.
                    string defaultRootFolder = project.GetConfigRules().GetRule("DefaultRootFolder");

                    if (!defaultRootFolder.IsEmpty())
                    {
                        if (!Path.IsPathRooted(defaultRootFolder))
                        {
                            defaultRootFolder = Path.Combine(CGlobal.LocalVaultDir, defaultRootFolder);
                        }
                    }
                    else
                    {
                        defaultRootFolder = CGlobal.LocalVaultDir;
                    }

                    // With an empty id this call looks the folder up by path. The call near the
                    // end does the opposite, looking up by id with an empty path.
                    projectFolderDetails = CGlobal.xplmSwPdm.GetFolderDetails("", defaultRootFolder);
                }
                if(projectFolderDetails == null)
                {
                    return null;
                }
                // A folder without both an id and a path cannot serve as the root.
                if (projectFolderDetails.PlmFolderId == null || projectFolderDetails.PlmPath == null)
                {
                    return null;
                }

                String projectFolderRoot = projectFolderDetails.PlmPath;
                String namingRule = RuleEvaluator.EvaluateRule(project, project.GetConfigRules().PlmNamingRule, false);
                String subFolderRule = RuleEvaluator.EvaluateRule(project, project.GetConfigRules().PlmSubFolderRule, false);
                if (!subFolderRule.IsEmpty())
                {
                    projectFolderRoot = Path.Combine(projectFolderRoot, subFolderRule);
                }

                // If the naming rule evaluates to empty, projectFolderPath stays null and the next
                // check returns null, so the subfolder alone is never used as the project folder.
                if (!namingRule.IsEmpty())
                {
                    projectFolderPath = Path.Combine(projectFolderRoot, namingRule);
                }

            }

            // Reached with both values empty only on the new-folder branch, when the naming rule
            // was empty or the root lookup failed.
            if (projectFolderId.IsEmpty() && projectFolderPath.IsEmpty())
            {
                return null;
            }

            if (projectFolderId.IsEmpty())
            {
                // Only a new project folder is created. An existing PlmFolderId skips creation and
                // goes straight to the detail lookup.
                var tempFolderDetails = CGlobal.xplmSwPdm.CreateFolder(projectFolderPath);
                if (tempFolderDetails == null)
                {
                    CUtilities.log(INFORMATIONLEVEL.INFO, "GetProjectFolder. Cannot create project folder by path " + projectFolderPath);
                    return null;
                }
                projectFolderId = tempFolderDetails.PlmFolderId;
            }
            
            var projectFolderDto = CGlobal.xplmSwPdm.GetFolderDetails(projectFolderId, "");
            if(projectFolderDto == null)
            {
                CUtilities.log(INFORMATIONLEVEL.ERROR, "GetProjectFolder. Cannot retrieve project folder information");
                return null;
            }

            project.PlmFolderId = projectFolderId;
            // projectFolderPath is null only when the folder id already existed, so the path comes
            // from the vault's own folder details.
            if(projectFolderPath == null)
            {
                projectFolderPath = projectFolderDto.PlmPath;
            }

            project.PlmPath = projectFolderPath;
            // Existing entries with the same keys are overwritten, while other project properties
            // are kept.
            foreach(KeyValuePair<String, String> pair in projectFolderDto.PlmProperties)
            {
                project.PlmProperties[pair.Key] = pair.Value;
            }
            // The three System-qualified values are written after the copy, so they win over any
            // same-named keys from the folder properties.
            project.PlmProperties[RuleEvaluator.FormatVarWithQualifier("System", "Name")] = projectFolderDto.PlmFolderId;
            project.PlmProperties[RuleEvaluator.FormatVarWithQualifier("System", "ID")] = project.PlmFolderId;
            project.PlmProperties[RuleEvaluator.FormatVarWithQualifier("System", "VaultPath")] = IntegrationLogic.GetPdmRelativePath(project.PlmPath);

            return projectFolderDto;
        }

        /// <summary>
        /// Repeats the add-files dialog until the project archive either already has a PlmId or is
        /// flagged AddToVault. It then generates derived files for every file that is in the vault
        /// or flagged, and adds only the flagged files without a PlmId. Returns true only if it
        /// reaches the end of the try block. Cancelling, or any exception including the
        /// UserAbortedException from GenerateDerivedFiles, yields false.
        /// </summary>
        private static bool ExportProjectDataAndAddFiles(ProjectArchive projectArchive, List<ProjectFile> filesList)
        {
            bool success = false;
            try
            {
                bool needAddProjectArchive = false;
                do
                {
                    // show Cad File, NEW
                    if (!CGlobal.xplmSwPdm.ShowAddFilesDialog(filesList.FindAll(file => file.PlmId.IsEmpty()), true))
                    {
                        CUtilities.log(INFORMATIONLEVEL.ERROR, "Add files was cancelled by user");
                        // Cancelling ends the operation at once when nothing is in the vault or
                        // selected. When some files qualify, the user may choose to continue with
                        // just those.
                        if (!filesList.Any(file => !file.PlmId.IsEmpty() || file.GetIntegrationContextFlag("AddToVault")))
                        {
                            return false;
                        }

                        if (CGlobal.UiProvider.AskUserYesNo("Do you want to cancel Check In operation?"))
                        {
                            return false;
                        }
                    }
                   
                    // On a first check-in the archive itself must be selected, so the dialog is
                    // shown again after the error until it is.
                    needAddProjectArchive = projectArchive.PlmId.IsEmpty() && !projectArchive.GetIntegrationContextFlag("AddToVault");
                    if (needAddProjectArchive)
                    {
                        CGlobal.UiProvider.ShowError("Project archive must be added to the vault at the first check-in");
                    }
                } while (needAddProjectArchive);

                List<ProjectFile> allFiles = filesList;

                List<ProjectFile> selectedForAddFiles = new List<ProjectFile>();
                foreach(ProjectFile file in allFiles)
                {
                    if(!file.PlmId.IsEmpty() || file.GetIntegrationContextFlag("AddToVault"))
                    {
                        selectedForAddFiles.Add(file);
                    }
                }            
                

                // This must run before AddFiles. GenerateDerivedFiles clears AddToVault on outputs
                // it could not find, and the AddFiles filter reads that flag, so missing outputs
                // are left out of the vault.
                GenerateDerivedFiles(projectArchive, selectedForAddFiles);

                // add new files to PDM
                CGlobal.xplmSwPdm.AddFiles(allFiles.FindAll(file => file.PlmId.IsEmpty() && file.GetIntegrationContextFlag("AddToVault")));
                success = true;
                CUtilities.logEnd();
                return success;
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
            }
            finally
            {
                CUtilities.logEnd();
            }
            return success;
        }

        /// <summary>
        /// Splits the selected files into Output and BomHeader objects and ignores all other types.
        /// It generates the outputs, then builds the part links for each BOM from the CAD BOM.
        /// Throws UserAbortedException when the user declines to continue past missing outputs.
        /// </summary>
        private static void GenerateDerivedFiles(ProjectArchive projectArchive, List<ProjectFile> selectedForGenerationFiles)
        {
            List<Output> outputs = new List<Output>();
            List<BomHeader> boms = new List<BomHeader>();
            foreach (ProjectFile file in selectedForGenerationFiles)
            {
                if (file is Output)
                {
                    outputs.Add(file as Output);
                }
                else if (file is BomHeader)
                {
                    boms.Add(file as BomHeader);
                }
            }
            // generate outputs
           
            var proj = projectArchive.Project.Location;
            if(outputs.Count > 0)
            {
                // The returned list names the outputs that could not be produced. An empty list
                // means all were generated.
                List<Output> missingOutputs = CGlobal.xplmCAD.GenerateOutputs(proj, outputs);
                if (missingOutputs.Count > 0)
                {
                    var outputsError = new List<String>();
                    outputsError.AddRange(missingOutputs.Select(output => output.UiName));
                    string outputsString = StringUtil.ListToString(outputsError, Environment.NewLine);
                    outputsString += Environment.NewLine + "Do you want to proceed (Ok) or cancel (Cancel)?";
                    bool proceed = CGlobal.UiProvider.AskUserAboutError("Cannot find outputs :", outputsString, true);
                    if (!proceed)
                    {
                        // The throw unwinds through ExportProjectDataAndAddFiles, whose catch
                        // turns it into a false result and stops the check-in.
                        throw new UserAbortedException("User cancelled check-in on outputs warning");
                    }

                    foreach (Output outputsError1 in missingOutputs)
                    {
                        // Missing outputs are matched back by Type, and only the first output of
                        // that type has its AddToVault flag cleared.
                        Output outputErr = outputs.Find(output => output.Type.EqualsWith(outputsError1.Type));
                        if (outputErr != null)
                        {
                            outputErr.IntegrationContext["AddToVault"] = false;
                        }
                    }
                }
            }

            // generate variant BOMs
            foreach(var bom in boms)
            {
                List<Component> selectedForVariantBom;
                var allBomCAD = new List<Component>();
                // Only a variant-specific BOM with a variant uses the variant BOM; any other BOM
                // uses the full project BOM.
                if (bom.IsVariantSpecific && bom.Variant != null)
                {
                    allBomCAD = CGlobal.xplmCAD.GetVariantBom(proj, bom.Variant.Id);
                }
                else
                {
                    allBomCAD = CGlobal.xplmCAD.GetProjectBom(proj);
                }


                // An empty or null CAD BOM adds no links to this BOM and moves on to the next one.
                if (allBomCAD == null || allBomCAD.Count == 0)
                    continue;
               

                if(bom.BomFiltrationStrategy == null)
                    bom.BomFiltrationStrategy = new BomFiltrationAcceptAllStrategy();                    

                selectedForVariantBom = bom.FilterBom(allBomCAD, null);

                //calculate components Ids
                foreach(Component componentComp in selectedForVariantBom)
                {
                    IntegrationLogic.SetObjectConfigRules(componentComp);
                    // Each component's config rules are set first, because CalculatePlmFileName
                    // evaluates them. The result becomes the ComponentId, which later steps group
                    // by.
                    componentComp.ComponentId = componentComp.CalculatePlmFileName("unassigned_part");
                }

                //set quantity of bulk components
                var quantityBom = selectedForVariantBom
                    .Where(part => !string.IsNullOrWhiteSpace(part.ComponentId))
                    .GroupBy(part1 => part1.ComponentId)
                    .Select(grp => new Component
                    {
                        ComponentId = grp.First().ComponentId,
                        QuantityInBom = (int)grp.Aggregate(0.0, (total, l) => total + l.QuantityInBom),
                    })
                    .ToList();

                // Each component gets the summed quantity of all components sharing its
                // ComponentId. Example: three rows with the same ComponentId and quantities 2, 1
                // and 1 give a group total of 4, and all three rows then hold 4. The sum is built
                // as a double and cast to int, so a fractional total is truncated.
                selectedForVariantBom.ForEach(bomComp => bomComp.QuantityInBom = quantityBom.Find(quantityComp => !string.IsNullOrWhiteSpace(quantityComp.ComponentId) && quantityComp.ComponentId.Equals(bomComp.ComponentId)).QuantityInBom);


                //get representatives
                var componentsRepresentatives = selectedForVariantBom
                    .Where(part => !string.IsNullOrWhiteSpace(part.ComponentId))
                    .GroupBy(part1 => part1.ComponentId)
                    .Select(group => group.First())
                    .ToList();

                // One representative per ComponentId is synchronized against the library folder
                // under the local vault. Links are added only if synchronization succeeds and only
                // for representatives that then have a PlmId, each carrying the summed quantity.
                if (IntegrationLogic.SynchronizeParts(Path.Combine(CGlobal.LocalVaultDir, SWPDMConfigManager.SwpcbConfig(false).Library.LibraryFolder),
                    componentsRepresentatives))
                {
                    // create plmLink
                    foreach (Component part in componentsRepresentatives.FindAll(part => !string.IsNullOrWhiteSpace(part.PlmId)))
                    {
                        PlmLink plmLink = new PlmLink(part, part.QuantityInBom);
                        plmLink.Attributes["ShowInBom"] = true;

                        bom.CadLinks.Add(plmLink);
                    }
                }
            }
        }

        /// <summary>
        /// Backs up the CAD project into the archive's CadPath and returns the archive path read
        /// from the ProjectArchive field of the result. The IntegrationException thrown when no
        /// archive is produced reaches Save's handler and ends the check-in before links and
        /// check-in run.
        /// </summary>
        private static string CreateProjectArchive(ProjectArchive projectArchive)
        {
            //export project file
            String proj = projectArchive.Project.Location;
            String path = projectArchive.CadPath;
            IXPlmDocument project = CGlobal.xplmCAD.BackupProject(proj, path);
            var archivePath = XplmObjectsConverter.GetFieldValue(project, "ProjectArchive", false);
            if (string.IsNullOrWhiteSpace(archivePath))
            {
                throw new IntegrationException("Project archive was not created");
            }

            return archivePath;
        }

        /// <summary>
        /// Needs the PlmPath and PlmFolderId set by GetProjectFolder, and returns false without
        /// touching any file when either is blank. Each file path is the project vault path, plus
        /// the file's folder rule if it is not blank, plus the file name. Example: C:\Vault\P100
        /// with folder rule Outputs and name board.zip gives C:\Vault\P100\Outputs\board.zip.
        /// </summary>
        private static bool SetPdmPathForFiles(ProjectArchive projectArchive)
        {
            CUtilities.logStart();
            Project project = projectArchive.Project;
            string vaultPath = projectArchive.Project.PlmPath;
            if (string.IsNullOrWhiteSpace(vaultPath) || string.IsNullOrWhiteSpace(project.PlmFolderId))
            {
                return false;
            }
            foreach (ProjectFile file in projectArchive.GetFilesList())
            {
                //set plmFileName
                if (string.IsNullOrWhiteSpace(file.GetConfigRules().PlmNamingRule))
                {
                    // A file with no naming rule falls back to its CAD file name, so
                    // CalculatePlmFileName has a rule to evaluate.
                    file.GetConfigRules().PlmNamingRule = "{FILE.CadFileName}";
                }
                string fileFolderRule = file.CalculatePlmPath();
                string fileFileName = file.CalculatePlmFileName("");

                string fileVaultPath = vaultPath;
                if (!string.IsNullOrWhiteSpace(fileFolderRule))
                {
                    fileVaultPath = Path.Combine(fileVaultPath, fileFolderRule);
                }
                fileVaultPath = Path.Combine(fileVaultPath, fileFileName);

                file.PlmPath = fileVaultPath;
                file.PlmFileName = fileFileName;
            }
            bool retVal = true;
            CUtilities.logEnd();
            return retVal;
        }

        /// <summary>
        /// Builds the vault reference tree from objects that already have a PlmId. The archive
        /// links to the board and to each BOM header, hidden in the BOM. Each BOM header links to
        /// the board, shown in the BOM with quantity 1. The board links to each output, hidden.
        /// Objects without a PlmId are skipped. Exceptions are logged, not rethrown, so Save
        /// carries on to the vault update.
        /// </summary>
        private static void SetReferencesBetweenFiles(ProjectArchive projectArchive, List<ProjectFile> projectFiles)
        {
            try
            {
                CUtilities.logMethodStart();

                Project project = projectArchive.Project;
                PcbBoard board = project.PcbBoard;
                if (board != null && !board.PlmId.IsEmpty())
                {
                    PlmLink boardLink = new PlmLink(board, 1);
                    boardLink.Attributes["ShowInBom"] = false;
                    projectArchive.CadLinks.Add(boardLink);
                }

                foreach (BomHeader bomHeader in project.BomHeaders)
                {
                    if (!bomHeader.PlmId.IsEmpty())
                    {
                        PlmLink plmLink = new PlmLink(bomHeader, 1);
                        plmLink.Attributes["ShowInBom"] = false;
                        projectArchive.CadLinks.Add(plmLink);


                        // The board link is only made for BOM headers that are themselves in the
                        // vault, and here it is marked to show in the BOM.
                        if (board != null && !board.PlmId.IsEmpty())
                        {
                            PlmLink boardLink = new PlmLink(board, 1);
                            boardLink.Attributes["ShowInBom"] = true;
                            bomHeader.CadLinks.Add(boardLink);
                        }
                    }
                }

                // Outputs are hung under the board, so none are linked when the board has no
                // PlmId.
                if (board != null && !board.PlmId.IsEmpty())
                {
                    foreach (Output output in project.Outputs)
                    {
                        if (!output.PlmId.IsEmpty())
                        {
                            PlmLink plmLink = new PlmLink(output, 1);
                            plmLink.Attributes["ShowInBom"] = false;
                            board.CadLinks.Add(plmLink);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
            }
            finally
            {
                CUtilities.logMethodEnd();
            }
        }

        /// <summary>
        /// Builds one head document from the setVariables parameters of the transaction file. For
        /// each document that carries an XPlmCollaboration structure and is checked out, it adds a
        /// child holding the setVariable parameters for that document, then sends all of it to PDM
        /// in a single call. Returns false when the head parameter list is null or an exception
        /// occurs. A null documentList returns true after only a log entry.
        /// </summary>
        private static bool attributeMappingCadToPlm(IXPlmDocumentCollection documentList)
        {
            try
            {
                //get mapping and values from CAD and fill documentList

                if (documentList != null)
                {
                    IXPlmUtilities utilities = new CXPlmUtilities();

                    IXPlmDocument headDocument = null;
                    headDocument = new CXPlmDocumentClass();
                    headDocument.ParameterList =
                        utilities.GetXmlParameterList(CGlobal.transactionXmlFile, "setVariables", null);

                    if (headDocument.ParameterList == null)
                    {
                        return false;
                    }

                    CUtilities.log(INFORMATIONLEVEL.DEBUG, "HEADDOCUMENT");
                    CUtilities.log(INFORMATIONLEVEL.DEBUG, headDocument);

                    foreach (CXPlmDocument doc in documentList)
                    {
                        string aModelPath = String.Empty;
                        CXPlmDocument child = null;

                        aModelPath = doc.ParameterList.FieldCollection.getItemByName2("ModelFullName");

                        CUtilities.log(INFORMATIONLEVEL.DEBUG, $"aModelPath = {aModelPath}");

                        if (doc.ParameterList.StructureCollection.getItemByName("XPlmCollaboration") != null)
                        {
                            if (CUtilities.isCheckedOut(doc))
                            {
                                child = new CXPlmDocumentClass();
                                child.ParameterList =
                                    utilities.GetXmlParameterList(CGlobal.transactionXmlFile, "setVariable", doc);

                                CUtilities.log(INFORMATIONLEVEL.DEBUG, "CHILDDOCUMENT");
                                CUtilities.log(INFORMATIONLEVEL.DEBUG, child);

                                // The children collection is created lazily, so a head document
                                // with no qualifying children is sent without one.
                                if (headDocument.Children == null)
                                {
                                    headDocument.Children = new CXPlmDocumentCollectionClass();
                                }

                                headDocument.Children.Add(child);
                            }
                        }

                    }

                    CXPlmDocument output = (CXPlmDocument)CGlobal.InvokePDM(headDocument);

                    CUtilities.log(INFORMATIONLEVEL.DEBUG, "OUTPUT");
                    CUtilities.log(INFORMATIONLEVEL.DEBUG, output);
                    return true;
                }

                CUtilities.log(INFORMATIONLEVEL.DEBUG, "Root document for attributeMappingPlmToCad is nothing after save!");
                return true;
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
                return false;
            }
        }

    }
}
