using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using SolidworksPCBCommon;
using SolidworksPCBCommon.Helpers;
using SolmeTro;
using CalroTec;
using GarleVo;
using GarleVo.SWPCB;
using XPlm = GarleVo.FenraTra;

namespace DortaNia
{
    public class CSWPDMConnector : ISWPdm
    {
        private readonly CXPlmUtilities _iUtil;

        public CSWPDMConnector()
        {
            _iUtil = new CXPlmUtilitiesClass();
        }

        #region Private methods
        /// <summary>
        /// Builds the per-file request from the named transaction template. The file is identified
        /// by FileID and FolderID when both are set. Otherwise it uses ModelFullName from PlmPath,
        /// or from CadPath when useCadPathAsModelName is true. If none of these apply, no
        /// identifying field is set.
        /// </summary>
        private IXPlmDocument GetProjectFileDocument(string transactionName, ProjectFile projectFile, bool useCadPathAsModelName = false)
        {
            // fileDoc is prepared but never returned; only transactionDoc leaves this method.
            var fileDoc = new CXPlmDocument();
            if (fileDoc.ParameterList == null)
            {
                fileDoc.ParameterList = new CParameterListClass();
            }
            if (fileDoc.ParameterList.FieldCollection == null)
            {
                fileDoc.ParameterList.FieldCollection = new CFieldCollectionClass();
            }

            var transactionDoc = new CXPlmDocument();
            transactionDoc.ParameterList = _iUtil.GetXmlParameterList(CGlobal.transactionXmlFile, transactionName);
            if (!string.IsNullOrWhiteSpace(projectFile.PlmId) && !string.IsNullOrWhiteSpace(projectFile.PlmFolderId))
            {
                XPlm.XplmObjectsConverter.SetFieldValue(transactionDoc, "FileID", projectFile.PlmId);
                XPlm.XplmObjectsConverter.SetFieldValue(transactionDoc, "FolderID", projectFile.PlmFolderId);
            }
            else if (!string.IsNullOrWhiteSpace(projectFile.PlmPath) && !useCadPathAsModelName)
            {
                XPlm.XplmObjectsConverter.SetFieldValue(transactionDoc, "ModelFullName", projectFile.PlmPath);
            }
            else if (!string.IsNullOrWhiteSpace(projectFile.CadPath) & useCadPathAsModelName)
            {
                XPlm.XplmObjectsConverter.SetFieldValue(transactionDoc, "ModelFullName", projectFile.CadPath);
            }

            return transactionDoc;
        }

        /// <summary>
        /// Loads the named transaction template and guarantees a Children collection, so callers
        /// can add per-file documents without a null check. Throws when the name is missing from
        /// the transaction file.
        /// </summary>
        private IXPlmDocument GetMethodCallDocument(string transactionName)
        {
            IXPlmDocument methodCallDoc = new CXPlmDocument();
            methodCallDoc.ParameterList = _iUtil.GetXmlParameterList(CGlobal.transactionXmlFile, transactionName);
            if (methodCallDoc.ParameterList == null)
            {
                throw new IntegrationException(transactionName + " transaction is not defined in transaction.xml");
            }
            if (methodCallDoc.Children == null)
            {
                methodCallDoc.Children = new CXPlmDocumentCollectionClass();
            }
            return methodCallDoc;
        }

        /// <summary>Connect to Solidworks Pcb Manager.</summary>
        /// <param name="vaultName">Vault name</param>
        /// <param name="selectedVault">Selected vault</param>
        /// <param name="connectedUser">Connected user</param>
        /// <param name="localVaultPath">Local vault path</param>
        /// <returns><b>true</b> if connect successful; otherwise, <b>false</b></returns>
        public bool Connect(string vaultName, out string selectedVault, out string connectedUser, out string localVaultPath)
        {
            CUtilities.logMethodStart();
            selectedVault = null;
            connectedUser = null;
            localVaultPath = null;
            try
            {
                var methodDoc = GetMethodCallDocument("connect");
                IXPlmDocument connectResultDoc = new CXPlmDocument();

                if (!String.IsNullOrEmpty(vaultName))
                {
                    XPlm.XplmObjectsConverter.SetFieldValue(methodDoc, "VaultName", vaultName);
                }
                // The template is loaded again with methodDoc passed in, so the VaultName set
                // above can be taken into the resulting parameter list. A null result means the
                // connect is treated as failed.
                IParameterList parameterList = _iUtil.GetXmlParameterList(CGlobal.transactionXmlFile, "connect", methodDoc);
                if (parameterList == null)
                {
                    return false;
                }
                methodDoc.ParameterList = parameterList;
                connectResultDoc = CGlobal.InvokePDM(methodDoc);
                // On success the vault name, local vault folder and user are stored globally.
                // ShowInPdm falls back to LocalVaultDir when a file has no PlmPath.
                if (connectResultDoc != null && connectResultDoc.ParameterList.FieldCollection != null)
                {
                    CGlobal.CurrentVaultName = XPlm.XplmObjectsConverter.GetFieldValue(connectResultDoc, "Vault", true);
                    CGlobal.LocalVaultDir = XPlm.XplmObjectsConverter.GetFieldValue(connectResultDoc, "VaultFullPath", true);
                    CGlobal.CurrentUser = XPlm.XplmObjectsConverter.GetFieldValue(connectResultDoc, "User", true);
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception e)
            {
                // Failures carrying this one HResult make the connect return false without going
                // through the error handler; every other failure is reported first and then also
                // returns false.
                if (e.HResult != -2146233088)
                {
                    CUtilities.errorhandler(e);
                }
                return false;
            }
            finally
            {
                CUtilities.logMethodEnd();
            }
        }

        /// <summary>Disconnect from PDM.</summary>
        public void Disconnect()
        {
            CUtilities.logMethodStart();
            try
            {
                var methodDoc = GetMethodCallDocument("disconnect");
                CGlobal.InvokePDM(methodDoc);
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

        /// <summary>Perform check out operation on the passed file. File reference is passed as a method's parameter, no XML input file is required.</summary>
        /// <param name="fileToCheckout">File to checkout. Project file (<see cref="ProjectFile"/>) </param>
        /// <param name="interactive">If true, any error etc. messages will be shown also in dialog. Suppress GUI mode if set to false</param>
        public void CheckoutFile(ProjectFile fileToCheckout, bool interactive = false)
        {
            CheckoutFiles(new List<ProjectFile> { fileToCheckout }, interactive);
        }

        /// <summary> Perform check out operation on the passed file. File reference is passed as a method's parameter, no XML input file is required.</summary>
        /// <typeparam name="T">This method is desinged to be type-safe. The type can be <see cref="ProjectArchive"/> or <see cref="ProjectFile"/>  </typeparam>
        /// <param name="filesToCheckout">List of the files to checkout.</param>
        /// <param name="interactive">If true, any error etc. messages will be shown also in dialog. Suppress GUI mode if set to false</param>
        public void CheckoutFiles<T>(List<T> filesToCheckout, bool interactive = false) where T : ProjectFile
        {
            CUtilities.logMethodStart();
            try
            {
                // An empty or null list returns before any request is built, so no vault call is
                // made.
                if (filesToCheckout == null || filesToCheckout.Count == 0) return;

                var trans = interactive ? "checkoutFiles" : "checkoutFiles_silent";
                var methodCallDoc = GetMethodCallDocument(trans);

                // Only files with a PlmId are sent to the vault; files without one are left out of
                // the request.
                foreach (T fileToCheckout in filesToCheckout)
                {
                    ProjectFile projectFile = fileToCheckout;
                    if (!string.IsNullOrWhiteSpace(projectFile.PlmId))
                    {
                        var fileDoc = GetProjectFileDocument("checkoutFile", projectFile);
                        methodCallDoc.Children.Add(fileDoc);
                    }
                }
                CGlobal.InvokePDM(methodCallDoc);

                // Every file in the list is marked reserved, including those skipped above for
                // lacking a PlmId. This runs only when InvokePDM did not throw.
                foreach (T fileToCheckout in filesToCheckout)
                {
                    fileToCheckout.ReservedInPlm = true;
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

        /// <summary> Perform undo check out operation on the passed file. File reference is passed as a method's parameter, no XML input file is required.</summary>
        /// <param name="projectFile">Project file to checkout. File should be under SolidWorks Manager's control. <see cref="ProjectFile"/></param>
        /// <param name="interactive">If true, any error etc. messages will be shown also in dialog. Suppress GUI mode if set to false</param>
        public void UndoCheckoutFile(ProjectFile projectFile, bool interactive = false)
        {
            CUtilities.logMethodStart();

            try
            {
                var methodCallDoc = GetMethodCallDocument("undocheckoutfiles");

                // The per-file part reuses the "checkinFile" template; only the outer
                // "undocheckoutfiles" transaction differs from a check-in.
                var fileDoc = GetProjectFileDocument("checkinFile", projectFile);
                methodCallDoc.Children.Add(fileDoc);

                CGlobal.InvokePDM(methodCallDoc);
                // The reserved flag is cleared only after the vault call returns; when it throws,
                // the flag keeps its previous value.
                projectFile.ReservedInPlm = false;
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

        /// <summary> Check in the file(s) submitted. <see cref="CSWPDMConnector.CheckoutFiles{T}"/></summary>
        /// <typeparam name="T">This method is desinged to be type-safe. The type can be <see cref="ProjectArchive"/> or <see cref="ProjectFile"/> </typeparam>
        /// <param name="filesToCheckin">File(s) to check in</param>
        /// <param name="interactive">If true, any error etc. messages will be shown also in dialog. Suppress GUI mode if set to false</param>
        public void CheckInFiles<T>(List<T> filesToCheckin, bool interactive = true) where T : ProjectFile
        {
            CUtilities.logMethodStart();

            try
            {
                if (filesToCheckin == null ||
                    filesToCheckin.Count == 0)
                {
                    return;
                }

                var trans = interactive ? "checkinFiles" : "checkinFiles_silent";
                var methodCallDoc = GetMethodCallDocument(trans);

                foreach (T fileToCheckin in filesToCheckin)
                {
                    if (!fileToCheckin.PlmId.IsEmpty())
                    {
                        var fileDoc = GetProjectFileDocument("checkinFile", fileToCheckin);
                        methodCallDoc.Children.Add(fileDoc);
                    }
                }

                // Nothing is sent when no file had a PlmId, and then no reserved flags are
                // cleared.
                if (methodCallDoc.Children.Count == 0) return;

                CGlobal.InvokePDM(methodCallDoc);

                // As with checkout, every file in the list is unmarked, not only those that were
                // sent.
                foreach (T fileToCheckin in filesToCheckin)
                {
                    fileToCheckin.ReservedInPlm = false;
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

        /// <summary> Obtain project file(s) info for given SolidWorks Manager project file(s). Fills the data as specified by <paramref name="filesToRefresh"/>, e.g. PlmId and PlmPath</summary>  
        /// <typeparam name="T">This method is desinged to be type-safe. The type can be <see cref="ProjectArchive"/> or <see cref="ProjectFile"/> </typeparam>
        /// <param name="filesToRefresh">Collection of files to get info for</param>
        public void GetFilesStateFromPdm<T>(List<T> filesToRefresh) where T : ProjectFile
        {
            CUtilities.logMethodStart();
            // Declared outside the try so the IntegrationException handler can see which files
            // were actually sent.
            List<ProjectFile> pLinks = new List<ProjectFile>();

            try
            {
                if (filesToRefresh == null || filesToRefresh.Count == 0) return;

                var methodCallDoc = GetMethodCallDocument("getFileDetails");
                // Collect input data
                foreach (T projFile in filesToRefresh)
                {
                    ProjectFile fileRef = projFile;
                    // Files are sent when they have either a PlmId or a PlmPath; files with
                    // neither cannot be identified and are skipped.
                    if (!string.IsNullOrWhiteSpace(fileRef.PlmId) || !string.IsNullOrWhiteSpace(fileRef.PlmPath))
                    {
                        var fileDoc = GetProjectFileDocument("getFileDetail", fileRef);
                        methodCallDoc.Children.Add(fileDoc);
                        pLinks.Add(fileRef);
                    }
                }

                // Invoke PDM DLL
                var retDoc = CGlobal.InvokePDM(methodCallDoc);

                // Parse response
                if (retDoc == null || retDoc.Children == null)
                {
                    return;
                }

                foreach (IXPlmDocument fileInformationDoc in retDoc.Children)
                {
                    string FileId = XPlm.XplmObjectsConverter.GetFieldValue(fileInformationDoc, "FileID");
                    string FilePath = XPlm.XplmObjectsConverter.GetFieldValue(fileInformationDoc, "ModelFullName");

                    // Results are matched back by PlmId when the sent file had one, and otherwise
                    // by PlmPath, both ignoring case. This mirrors how GetProjectFileDocument
                    // identified the file. A file without a PlmId but with a null PlmPath would
                    // make this lookup throw.
                    ProjectFile projectFile = pLinks.Find(file => !string.IsNullOrWhiteSpace(file.PlmId) ?
                            file.PlmId.Equals(FileId, StringComparison.OrdinalIgnoreCase) :
                            file.PlmPath.Equals(FilePath, StringComparison.OrdinalIgnoreCase));

                    if (projectFile != null)
                    {
                        GetFileDetailsFromDoc(projectFile, fileInformationDoc);
                    }
                }
            }
            catch (IntegrationException e)
            {
                // Only this HResult gets special handling; any other IntegrationException is
                // reported like the errors below.
                if (e.InnerException?.HResult == -2147220927) //File is not in PDM Vault
                {
                    //Single (non-page) summary request. Rethow exception
                    if (pLinks.Count == 1)
                    {
                        throw;
                    }

                    //Page summary request. Ok, some items are not in PDM Vault - Check whether it's because they were deleted
                    foreach (ProjectFile file in pLinks)
                    {
                        if (!string.IsNullOrWhiteSpace(file.PlmId) || !string.IsNullOrWhiteSpace(file.PlmPath))
                        {
                            if (IntegrationLogic.IsFileDeletedFromPDM(file))
                            {
                                file.IntegrationContext["DeletedFromVault"] = true;
                            }
                        }
                    }
                }
                else
                {
                    CUtilities.errorhandler(e);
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
        /// Copies vault state onto the file. bool.Parse throws if IsLocked is missing or not
        /// "True"/"False". The local path comes from the GetLocalPath field.
        /// </summary>
        private static void GetFileDetailsFromDoc(ProjectFile projectFile, IXPlmDocument fileInformationDoc)
        {
            projectFile.PlmId = XPlm.XplmObjectsConverter.GetFieldValue(fileInformationDoc, "FileID");
            projectFile.PlmFolderId = XPlm.XplmObjectsConverter.GetFieldValue(fileInformationDoc, "FolderID");
            projectFile.PlmFileName = XPlm.XplmObjectsConverter.GetFieldValue(fileInformationDoc, "Name");
            projectFile.PlmPath = XPlm.XplmObjectsConverter.GetFieldValue(fileInformationDoc, "GetLocalPath");
            projectFile.ReservedInPlm = bool.Parse(XPlm.XplmObjectsConverter.GetFieldValue(fileInformationDoc, "IsLocked"));
            projectFile.ReservedByUser = XPlm.XplmObjectsConverter.GetFieldValue(fileInformationDoc, "LockedByUser");
            string lockedOnComputer = XPlm.XplmObjectsConverter.GetFieldValue(fileInformationDoc, "LockedOnComputer");
            // The computer name is appended only when both user and computer are known. Example:
            // "jdoe" on "WS01" becomes "jdoe <WS01>".
            if (!string.IsNullOrWhiteSpace(projectFile.ReservedByUser) &&
                !string.IsNullOrWhiteSpace(lockedOnComputer))
            {
                projectFile.ReservedByUser += " <" + lockedOnComputer + ">";
            }
            projectFile.PlmVersion = XPlm.XplmObjectsConverter.GetFieldValue(fileInformationDoc, "CurrentVersion");
            projectFile.PlmRevision = XPlm.XplmObjectsConverter.GetFieldValue(fileInformationDoc, "CurrentRevision");
        }

        /// <summary>Returen the project file info for SolidWorks Manager project file. Fills the data as specified by <paramref name="fileToRefresh"/>, e.g. PlmId and PlmPath</summary> 
        /// <param name="fileToRefresh">File to get info for</param>
        public void GetFileStateFromPdm(ProjectFile fileToRefresh)
        {
            GetFilesStateFromPdm(new List<ProjectFile> { fileToRefresh });
        }

        /// <summary>Get variable values for solidworks manager project file(s). Fills the data as specified by <paramref name="projectFiles"/></summary> 
        /// <typeparam name="T">This method is desinged to be type-safe. The type can be <see cref="ProjectArchive"/> or <see cref="ProjectFile"/> </typeparam>
        /// <param name="projectFiles">List of files to get variables for</param>
        /// <param name="listOfVarNames">List of the variable names to get variables for</param>
        public void GetFilesVariables<T>(List<T> projectFiles, List<string> listOfVarNames) where T : ProjectFile
        {
            CUtilities.logMethodStart();
            try
            {
                var methodCallDoc = GetMethodCallDocument("getVariables");

                // The requested variable names are set once on the shared method document, so
                // every file in the batch is asked for the same variables.
                var varSetStruct = methodCallDoc.ParameterList.getStructure("VariableSet");
                varSetStruct.FieldCollection = new CFieldCollectionClass();
                foreach (string varName in listOfVarNames)
                {
                    varSetStruct.FieldCollection.AddField(varName);
                }

                foreach (T projectFile in projectFiles)
                {
                    // Files without a PlmId are not sent, but the matching below can still pick
                    // them by PlmPath.
                    if (!projectFile.PlmId.IsEmpty())
                    {
                        var fileInfoDoc = GetProjectFileDocument("getVariable", projectFile);
                        methodCallDoc.Children.Add(fileInfoDoc);
                    }
                }

                var retDoc = CGlobal.InvokePDM(methodCallDoc);

                // Parse response
                if (retDoc == null || retDoc.Children == null)
                {
                    return;
                }

                foreach (IXPlmDocument doc in retDoc.Children)
                {
                    string FileId = XPlm.XplmObjectsConverter.GetFieldValue(doc, "FileID");
                    string FilePath = XPlm.XplmObjectsConverter.GetFieldValue(doc, "ModelFullName");

                    ProjectFile projectFile = projectFiles
                        .Find(file => !file.PlmId.IsEmpty() ?
                            file.PlmId.EqualsWith(FileId) :
                            file.PlmPath.EqualsWith(FilePath));

                    if (projectFile != null)
                    {
                        // These fields identify the file in the response and are not variables, so
                        // they are kept out of PlmProperties. The comparison ignores case.
                        string[] systemFields = { "ModelFullName", "FileID", "FolderID", "Configuration" };
                        foreach (IField field in doc.ParameterList.FieldCollection)
                        {
                            if (!systemFields.Contains(field.Name, StringComparer.CurrentCultureIgnoreCase))
                            {
                                // Existing properties with the same name are overwritten; other
                                // entries are left as they are.
                                projectFile.PlmProperties[field.Name] = field.StringValue;
                            }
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

        /// <summary>Set variable values for solidworks manager project file(s)</summary> 
        /// <typeparam name="T">This method is desinged to be type-safe. The type can be <see cref="ProjectArchive"/> or <see cref="ProjectFile"/> </typeparam>
        /// <param name="projectFiles">List of files to set variables for</param>
        public void SetFilesVariables<T>(List<T> projectFiles) where T : ProjectFile
        {
            CUtilities.logMethodStart();
            try
            {
                var methodCallDoc = GetMethodCallDocument("setVariables");

                // Unlike the other batch methods, every file is sent here, with or without a
                // PlmId.
                foreach (T projectFile in projectFiles)
                {
                    IXPlmDocument trDoc = GetProjectFileDocument("setVariable", projectFile);

                    var varSetStruct = trDoc.ParameterList.getStructure("VariableSet");
                    foreach (string key in projectFile.PlmProperties.Keys)
                    {
                        // The field collection is created only when the file has at least one
                        // property. A file with none is still sent, with an empty VariableSet.
                        if (varSetStruct.FieldCollection == null)
                        {
                            varSetStruct.FieldCollection = new CFieldCollectionClass();
                        }
                        varSetStruct.FieldCollection.AddField(key, projectFile.PlmProperties[key]);
                    }

                    methodCallDoc.Children.Add(trDoc);
                }

                CGlobal.InvokePDM(methodCallDoc);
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

        /// <summary> Show project file in PDM Explorer. If project file is not under vault control, show vault content in explorer</summary>  
        /// <param name="projectFile">Project file.<see cref="ProjectFile"/> </param>
        public void ShowInPdm(ProjectFile projectFile)
        {
            CUtilities.logMethodStart();
            string path = CGlobal.LocalVaultDir;
            if (!string.IsNullOrWhiteSpace(projectFile.PlmPath))
            {
                path = projectFile.PlmPath;
            }

            try
            {
                var utilities = new CXPlmUtilitiesClass();
                // Double quotes are stripped from the path so it cannot end the quoted argument
                // early. Example: a"b.pcb becomes ab.pcb.
                var cmd = $"explorer /select,\"{path?.Replace("\"", string.Empty)}\"";

                // Non-blocking, so the method returns while Explorer is still opening.
                utilities.Exec(cmd, SWPdmExecType.SwPdmExec_NonBlocking);
                CUtilities.log(TraceLevel.Detail, $"explorer was started with cmd '{cmd}'", false);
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

        /// <summary>Show the product PDM Search interface.</summary> 
        /// <param name="defaultFolder">Default folder; not used</param>
        public void ShowSearch(string defaultFolder)
        {
            CUtilities.logMethodStart();
            try
            {
                var methodCallDoc = GetMethodCallDocument("showSearchTool");
                CGlobal.InvokePDM(methodCallDoc);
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

        /// <summary>Show the file version selection dialog. File should be under the SolidWorks Manager's control.</summary> 
        /// <param name="projectFile">File to give access to its version history <see cref="ProjectFile"/> </param>
        /// <returns>Selected file version</returns>
        public int ShowFileVersionSelectionDlg(ProjectFile projectFile)
        {
            // -1 is returned when nothing was selected, when no version came back, and on any
            // error.
            int version = -1;
            CUtilities.logMethodStart();

            try
            {
                var methodCallDoc = GetMethodCallDocument("showfileshistory");

                var fileDoc = GetProjectFileDocument("showfilehistory", projectFile);
                methodCallDoc.Children.Add(fileDoc);

                var retVal = CGlobal.InvokePDM(methodCallDoc);
                if (retVal.Children != null && retVal.Children.Count > 0)
                {
                    // Index 1 is read after checking that Count is greater than zero; this code
                    // relies on the collection indexing used throughout, where 1 is the first
                    // child.
                    string versionString = XPlm.XplmObjectsConverter.GetFieldValue(retVal.Children[1], "Version");
                    if (!string.IsNullOrWhiteSpace(versionString))
                    {
                        // int.Parse throws on non-numeric text; that case ends up in the catch and
                        // returns -1.
                        version = int.Parse(versionString);
                    }
                }
                return version;
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
                return -1;
            }
            finally
            {
                CUtilities.logMethodEnd();
            }
        }

        /// <summary> Get specific file version from PDM to local folder. Implementation is optional.</summary>
        /// <param name="projectFile">Project file<see cref="ProjectFile"/></param>
        /// <param name="targetPath">Target file path. Use null or empty for default value</param>
        /// <param name="version">File verion. Specify 0 or negative value to get 'current' version</param>
        public void GetFileVersion(ProjectFile projectFile, string targetPath, int version = 0)
        {
            CUtilities.logMethodStart();
            try
            {
                var methodCallDoc = GetMethodCallDocument("getfilesversion");

                var fileDoc = GetProjectFileDocument("getVersion_Single", projectFile);
                if (!string.IsNullOrWhiteSpace(targetPath))
                {
                    XPlm.XplmObjectsConverter.SetFieldValue(fileDoc, "TargetPath", targetPath);
                }

                // The version is always sent, so 0 or a negative value reaches the vault
                // unchanged.
                XPlm.XplmObjectsConverter.SetFieldValue(fileDoc, "Version", version.ToString());

                methodCallDoc.Children.Add(fileDoc);

                CGlobal.InvokePDM(methodCallDoc);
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

        ///<summary> Show a file chooser dialog. Empty string is returned if the user press the cancle button.</summary>
        ///<param name="filter">File filter</param>
        public string BrowseFile(string filter)
        {
            CUtilities.logMethodStart();

            try
            {
                var methodCallDoc = GetMethodCallDocument("browseFile");
                if (!string.IsNullOrWhiteSpace(filter))
                {
                    XPlm.XplmObjectsConverter.SetFieldValue(methodCallDoc, "Filter", filter);
                }
                var browseFileDoc = CGlobal.InvokePDM(methodCallDoc);
                // On error null is returned instead of a value read from the result.
                return XPlm.XplmObjectsConverter.GetFieldValue(browseFileDoc, "ModelFullName");
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
                return null;
            }
            finally
            {
                CUtilities.logMethodEnd();
            }
        }

        ///<summary> Show a folder chooser dialog. null is returned if the user press the cancle button.</summary>
        public BaseIntegrationObject BrowseFolder()
        {
            CUtilities.logMethodStart();
            BaseIntegrationObject folder = null;
            try
            {
                var methodCallDoc = GetMethodCallDocument("browseFolder");
                var browseFolderDoc = CGlobal.InvokePDM(methodCallDoc);
                string folderPath = XPlm.XplmObjectsConverter.GetFieldValue(browseFolderDoc, "TargetPath");
                string folderId = XPlm.XplmObjectsConverter.GetFieldValue(browseFolderDoc, "FolderID");
                // A folder object is created only when a FolderID came back, so a cancelled dialog
                // gives null.
                if (!string.IsNullOrWhiteSpace(folderId))
                {
                    folder = new BaseIntegrationObject();
                    folder.PlmFolderId = folderId;
                    folder.PlmPath = folderPath;
                }
                return folder;
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
                return null;
            }
            finally
            {
                CUtilities.logMethodEnd();
            }
        }

        ///<summary> Create a folder in the Solidworks Manager. Return the FolderID of the created/existing folder</summary>
        ///<param name="fullPdmFolderPath"></param>
        public BaseIntegrationObject CreateFolder(string fullPdmFolderPath)
        {
            CUtilities.logMethodStart();
            try
            {
                BaseIntegrationObject folder = null;

                // Null or empty paths return null before any vault call is made.
                if (fullPdmFolderPath.IsEmpty()) return null;

                //Pdm method doc wrapper
                var methodCallDoc = GetMethodCallDocument("addFolders");

                //Method call document
                var addFolderDoc = GetMethodCallDocument("addFolder");
                // The child is added before its field is set; both refer to the same document
                // object, so the value is still sent.
                methodCallDoc.Children.Add(addFolderDoc);
                XPlm.XplmObjectsConverter.SetFieldValue(addFolderDoc, "ModelFullName", fullPdmFolderPath);

                var addFolderXmlDoc = CGlobal.InvokePDM(methodCallDoc);
                if (addFolderXmlDoc != null && addFolderXmlDoc.Children != null &&
                    addFolderXmlDoc.Children.Count > 0)
                {
                    folder = new BaseIntegrationObject();
                    folder.PlmPath = fullPdmFolderPath;
                    // The path stored is the requested one, not a path read back from the vault.
                    folder.PlmFolderId = XPlm.XplmObjectsConverter.GetFieldValue(addFolderXmlDoc.Children[1], "FolderID", true);
                }

                return folder;
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
                return null;
            }
            finally
            {
                CUtilities.logMethodEnd();
            }
        }

        ///<summary> Show the Add File(s) dialog (if the interactive flag is set to true) and add the file(s) to the Solidworks Manager. 
        /// The plm ID and folder ID of the added file will be filled in the file serpresentation.
        /// If the interactive flag is set to false, the plm ID is empty after this call but the files are actualy added to the vault.</summary>
        /// <typeparam name="T">This method is desinged to be type-safe. The type can be <see cref="ProjectArchive"/> or <see cref="ProjectFile"/></typeparam>
        /// <param name="filesList">List of files to add to the PDM</param> 
        /// <param name="interactive">If true, any error etc. messages will be shown also in dialog. Suppress GUI mode if set to false</param>
        public bool ShowAddFilesDialog<T>(List<T> filesList, bool interactive = true) where T : ProjectFile
        {
            bool fileAdded = false;
            CUtilities.logMethodStart();
            try
            {
                // An empty list counts as success and returns true.
                if (filesList == null || filesList.Count == 0) return true;

                var methodCallDoc = GetMethodCallDocument("getAddFilesDetails");
                // ShowDlg controls whether the vault shows its dialog. With false, files are added
                // without it.
                XPlm.XplmObjectsConverter.SetFieldValue(methodCallDoc, "ShowDlg", interactive);

                int exportedFileNumber = 0;
                List<TemporaryFile> temporaryFiles = new List<TemporaryFile>(filesList.Count);
                foreach (T fileRef in filesList)
                {
                    ProjectFile projectFile = fileRef;
                    var fileDoc = GetProjectFileDocument("addFile", projectFile, true);

                    // A numbered temporary name is made per file. Example: the third file gets
                    // swpcb_exported_2 in the temp folder.
                    string fileName = Path.Combine(GlobalConst.GET_TMP_FILES_FOLDER(), "swpcb_exported_" + exportedFileNumber++);
                    temporaryFiles.Add(new TemporaryFile(fileName, true, false));
                    // Virtual files without a CadPath are pointed at the temporary name so the
                    // caller has a path to export to.
                    if (projectFile.IsVirtual && string.IsNullOrWhiteSpace(projectFile.CadPath))
                    {
                        projectFile.CadPath = fileName;
                    }

                    XPlm.XplmObjectsConverter.SetFieldValue(fileDoc, "ModelFullName", fileName);
                    // The target folder comes from the intended vault path and the name from
                    // PlmFileName. A null PlmPath gives a null TargetPath.
                    string targetPath = Path.GetDirectoryName(projectFile.PlmPath);
                    XPlm.XplmObjectsConverter.SetFieldValue(fileDoc, "TargetPath", targetPath);
                    XPlm.XplmObjectsConverter.SetFieldValue(fileDoc, "NewName", projectFile.PlmFileName);

                    methodCallDoc.Children.Add(fileDoc);
                }

                var retVal = CGlobal.InvokePDM(methodCallDoc);

                if (retVal != null && retVal.Children != null && retVal.Children.Count > 0)
                {
                    foreach (IXPlmDocument resultDoc in retVal.Children)
                    {
                        string edmrip = XPlm.XplmObjectsConverter.GetFieldValue(resultDoc, "Edmrip_CheckAdd");
                        // bool.Parse throws on anything other than "True" or "False", which goes
                        // to the catch and returns false.
                        if (!string.IsNullOrWhiteSpace(edmrip) && bool.Parse(edmrip))
                        {
                            // true if at least one file was reported as added, even when it could
                            // not be matched back to the list.
                            fileAdded = true;

                            string filePath = XPlm.XplmObjectsConverter.GetFieldValue(resultDoc, "TargetFullName");
                            if (!string.IsNullOrWhiteSpace(filePath))
                            {
                                // The match is by PlmPath; a list entry with a null PlmPath would
                                // throw here.
                                ProjectFile projectFile = filesList.Find(file => file.PlmPath.Equals(filePath, StringComparison.OrdinalIgnoreCase));
                                if (projectFile != null)
                                {
                                    projectFile.IntegrationContext["AddToVault"] = true;
                                }
                            }
                        }
                    }
                }

                // The placeholder files are kept (not deleted when their objects are collected): they are the
                // CadPath of virtual files, which are copied into the vault later in the save. The same holds in AddFiles.
                temporaryFiles.Clear();
                temporaryFiles = null;
                
                return fileAdded;
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
                return false;
            }
            finally
            {
                CUtilities.logMethodEnd();
            }
        }


        ///<summary> Add the file(s) to the Solidworks Manager. The plm ID and folder ID of the added file will be filled in the file serpresentation.</summary>
        /// <typeparam name="T">This method is desinged to be type-safe. The type can be <see cref="ProjectArchive"/> or <see cref="ProjectFile"/></typeparam>
        /// <param name="filesList">List of files to add to the PDM</param> 
        public void AddFiles<T>(List<T> filesList) where T : ProjectFile
        {
            CUtilities.logMethodStart();
            try
            {
                if (filesList == null || filesList.Count == 0) return;

                List<TemporaryFile> temporaryFiles = new List<TemporaryFile>(filesList.Count);
                int exportedFileNumber = 0;

                var methodCallDoc = GetMethodCallDocument("addFiles");
                // This variant never shows the add dialog.
                XPlm.XplmObjectsConverter.SetFieldValue(methodCallDoc, "ShowDlg", false);

                foreach (T fileRef in filesList)
                {
                    ProjectFile projectFile = fileRef;
                    string fileName = Path.Combine(GlobalConst.GET_TMP_FILES_FOLDER(), "swpcb_exported_" + exportedFileNumber++);
                    temporaryFiles.Add(new TemporaryFile(fileName, true, false));
                    if (projectFile.IsVirtual && string.IsNullOrWhiteSpace(projectFile.CadPath))
                    {
                        projectFile.CadPath = fileName;
                    }

                    IXPlmDocument fileDoc = GetProjectFileDocument("addFile", projectFile, true);
                    string targetPath = Path.GetDirectoryName(projectFile.PlmPath);
                    // ModelFullName is replaced by the temporary file only for archives; plain
                    // project files keep the CadPath set by GetProjectFileDocument.
                    if (projectFile is ProjectArchive)
                    {
                        XPlm.XplmObjectsConverter.SetFieldValue(fileDoc, "ModelFullName", fileName);
                    }
                    XPlm.XplmObjectsConverter.SetFieldValue(fileDoc, "TargetPath", targetPath);
                    XPlm.XplmObjectsConverter.SetFieldValue(fileDoc, "NewName", projectFile.PlmFileName);

                    methodCallDoc.Children.Add(fileDoc);
                }

                IXPlmDocument retVal = CGlobal.InvokePDM(methodCallDoc);

                if (retVal != null && retVal.Children != null && retVal.Children.Count > 0)
                {
                    foreach (IXPlmDocument resultDoc in retVal.Children)
                    {
                        string aFullName = XPlm.XplmObjectsConverter.GetFieldValue(resultDoc, "ModelFullName");
                        string result = XPlm.XplmObjectsConverter.GetFieldValue(resultDoc, "Result");
                        // Only entries whose Result is exactly "added" (case-sensitive) are
                        // applied to the list.
                        if (!string.IsNullOrWhiteSpace(aFullName) && "added".Equals(result))
                        {
                            ProjectFile file = filesList.Find(projectFile => projectFile.PlmPath.EqualsWith(aFullName));
                            if (file != null)
                            {
                                file.PlmId = XPlm.XplmObjectsConverter.GetFieldValue(resultDoc, "FileID");
                                file.PlmFolderId = XPlm.XplmObjectsConverter.GetFieldValue(resultDoc, "FolderID");
                                // PlmPath is filled from the vault only when empty. Since matching
                                // above is by PlmPath, this branch is reached only if EqualsWith
                                // matches an empty path.
                                if (string.IsNullOrWhiteSpace(file.PlmPath))
                                {
                                    file.PlmPath = XPlm.XplmObjectsConverter.GetFieldValue(resultDoc, "TargetFullName");
                                }
                                // A newly added file is treated as reserved by the current user.
                                file.ReservedInPlm = true;
                            }
                        }
                    }
                }

                temporaryFiles.Clear();
                temporaryFiles = null;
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

        /// <summary>Update the reference structure stored in the SWPdm. No checkout involved in the operation. 
        /// Only simple BOM structure is currently supported: SWPCB Project file with a list of simple part files (no 3rd level tree).</summary>  
        /// <param name="projectFile">Master project file <see cref="ProjectFile"/> </param>
        private void UpdateTopLevelPdmLink(ProjectFile projectFile)
        {
            CUtilities.logMethodStart();
            // This returns before logMethodStart has a matching logMethodEnd, since the
            // try/finally has not been entered yet.
            if (projectFile == null || projectFile.CadLinks.Count == 0) return;
            try
            {
                var methodCallDoc = GetMethodCallDocument("updateReferences");

                IXPlmDocument masterDoc = GetProjectFileDocument("updateReference", projectFile);
                methodCallDoc.Children.Add(masterDoc);

                foreach (PlmLink plmLink in projectFile.CadLinks)
                {
                    var linkedProjectFile = plmLink.LinkedFile;

                    if (linkedProjectFile != null)
                    {
                        if (!string.IsNullOrWhiteSpace(linkedProjectFile.PlmId) ||
                            !string.IsNullOrWhiteSpace(linkedProjectFile.PlmPath))
                        {
                            var trDoc = GetProjectFileDocument("updateReference", linkedProjectFile);
                            // ModelFullName is always overwritten with PlmPath, even when FileID
                            // and FolderID were set.
                            XPlm.XplmObjectsConverter.SetFieldValue(trDoc, "ModelFullName", linkedProjectFile.PlmPath);
                            // Convert.ToInt32 rounds the quantity to the nearest integer, with
                            // halves going to the even number. Example: 2.5 becomes 2.
                            XPlm.XplmObjectsConverter.SetFieldValue(trDoc, "Quantity", Convert.ToInt32(plmLink.Quantity));

                            bool showInBom = false;
                            // ShowInBom defaults to false; when present it must be a bool, or the
                            // cast throws.
                            if (plmLink.Attributes.ContainsKey("ShowInBom"))
                            {
                                showInBom = (bool)plmLink.Attributes["ShowInBom"];
                            }
                            XPlm.XplmObjectsConverter.SetFieldValue(trDoc, "ShowInBOM", showInBom.ToString());

                            if (masterDoc.Children == null)
                            {
                                masterDoc.Children = new CXPlmDocumentCollectionClass();
                            }
                            masterDoc.Children.Add(trDoc);
                        }
                    }
                }
                CGlobal.InvokePDM(methodCallDoc);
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


        /// <summary>Performs the emulation of the iterations needed for the Solidworks Manager. Updates the reference structure stored in Solidworks Manager using the reference tree.</summary> 
        /// <param name="projectFile">Project file</param>
        public void UpdatePdmLinksTree(ProjectFile projectFile)
        {
            if (projectFile == null)
            {
                return;
            }
            UpdateTopLevelPdmLink(projectFile);

            foreach (PlmLink plmLink in projectFile.CadLinks)
            {
                UpdatePdmLinksTree(plmLink.LinkedFile);
            }
        }

        /// <summary>Return Solidworks Manager folder detail(s). The ID and the path fields will be filled</summary> 
        /// <param name="folderId">Folder ID</param>
        /// <param name="folderPath">In case folder ID is empty, use the path. Either folder ID or path have to be specified</param>
        public BaseIntegrationObject GetFolderDetails(string folderId, string folderPath = "")
        {
            CUtilities.logMethodStart();

            // At least one identifier is required; both are sent when both are given.
            if (string.IsNullOrWhiteSpace(folderId) && string.IsNullOrWhiteSpace(folderPath))
            {
                return null;
            }

            try
            {
                var methodCallDoc = GetMethodCallDocument("getFoldersDetails");

                //Add method doc
                var addFolderDoc = GetMethodCallDocument("getFolderDetails");
                if (!string.IsNullOrWhiteSpace(folderId)) XPlm.XplmObjectsConverter.SetFieldValue(addFolderDoc, "FolderID", folderId);
                if (!string.IsNullOrWhiteSpace(folderPath)) XPlm.XplmObjectsConverter.SetFieldValue(addFolderDoc, "ModelFullName", folderPath);
                methodCallDoc.Children.Add(addFolderDoc);

                //Invoke
                var retDoc = CGlobal.InvokePDM(methodCallDoc);

                // The null-conditional chain returns null when there is no result or no children;
                // the indexer itself can still throw when the collection is empty.
                var folderDoc = retDoc?.Children?[1];
                if (folderDoc == null) return null;


                BaseIntegrationObject folder = new BaseIntegrationObject();
                // The FolderID goes into PlmId, and PlmFolderId receives the folder's Name field.
                folder.PlmId = XPlm.XplmObjectsConverter.GetFieldValue(folderDoc, "FolderID");
                folder.PlmPath = XPlm.XplmObjectsConverter.GetFieldValue(folderDoc, "ModelFullName");
                folder.PlmFolderId = XPlm.XplmObjectsConverter.GetFieldValue(folderDoc, "Name");
                var varSetStruct = folderDoc.ParameterList.StructureCollection?.getItemByName("VariableSet");
                if (varSetStruct != null)
                {
                    // All VariableSet fields are copied as strings into PlmProperties.
                    foreach (IField field in varSetStruct.FieldCollection)
                    {
                        folder.PlmProperties[field.Name] = field.StringValue;
                    }
                }

                return folder;
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
                return null;
            }
            finally
            {
                CUtilities.logMethodEnd();
            }
        }

        /// <summary>Set Solidworks Manager folder variables. Silent pseudo-interactive approach.</summary>
        /// <param name="folderId">Folder id. Either folder it or path should be specified.</param>
        /// <param name="variables">String variable name and value dictionary</param>
        /// <param name="folderPath">Folder path</param>
        public bool SetFolderVariables(string folderId, Dictionary<string, string> variables, string folderPath = "")
        {
            CUtilities.logMethodStart();

            if (string.IsNullOrWhiteSpace(folderId) && string.IsNullOrWhiteSpace(folderPath))
            {
                return false;
            }

            try
            {
                var methodCallDoc = GetMethodCallDocument("setFoldersVariables");

                var setFolderVarDoc = GetMethodCallDocument("setFolderVariables");
                if (!string.IsNullOrWhiteSpace(folderId)) XPlm.XplmObjectsConverter.SetFieldValue(setFolderVarDoc, "FolderID", folderId);
                if (!string.IsNullOrWhiteSpace(folderPath)) XPlm.XplmObjectsConverter.SetFieldValue(setFolderVarDoc, "ModelFullName", folderPath);

                var varSetStruct = setFolderVarDoc.ParameterList.getStructure("VariableSet");
                if (varSetStruct.FieldCollection == null)
                {
                    varSetStruct.FieldCollection = new CFieldCollectionClass();
                }
                foreach (var variable in variables)
                {
                    varSetStruct.FieldCollection.AddField(variable.Key, variable.Value);
                }

                methodCallDoc.Children.Add(setFolderVarDoc);

                CGlobal.InvokePDM(methodCallDoc);

                // true means only that the call did not throw.
                return true;
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
                return false;
            }
            finally
            {
                CUtilities.logMethodEnd();
            }
        }

        /// <summary>Search vault for files, that match given pattern </summary>
        /// <param name="fileNamePattern">Pattern string. Should be a valid Windows filename (no control characters are allowed)</param>
        /// <param name="rootFolder">limit the search to that folder. null or empty string to search root vault</param>
        public List<ProjectFile> SearchForFiles(string fileNamePattern, string rootFolder = null)
        {
            CUtilities.logMethodStart();

            List<ProjectFile> searchResults = new List<ProjectFile>();
            try
            {
                var methodCallDoc = GetMethodCallDocument("search");

                // Search is always recursive below the root folder.
                methodCallDoc.ParameterList.getStructure("Tokens").FieldCollection.getItemByName("Edmstok_Recursive").Value = true;
                methodCallDoc.ParameterList.getStructure("SearchParameter").FieldCollection.getItemByName("Edmstok_Name").Value = fileNamePattern;
                // A null rootFolder is passed through as is; the parameter doc says that means the
                // vault root.
                XPlm.XplmObjectsConverter.SetFieldValue(methodCallDoc, "DefaultFolder", rootFolder);


                var retDoc = CGlobal.InvokePDM(methodCallDoc);
                // retDoc is used without a null check; a null result ends in the catch and returns
                // the empty list.
                if (retDoc.Children != null)
                {
                    foreach (IXPlmDocument document in retDoc.Children)
                    {
                        // Each hit becomes a new ProjectFile filled the same way as a state
                        // refresh.
                        ProjectFile projectFile = new ProjectFile();
                        GetFileDetailsFromDoc(projectFile, document);

                        searchResults.Add(projectFile);
                    }
                }
                return searchResults;
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
                // Results collected before an error are returned rather than discarded.
                return searchResults;
            }
            finally
            {
                CUtilities.logMethodEnd();
            }
        }

        /// <summary> Show folder info in PDM Explorer.</summary> 
        /// <param name="folderId">Folder id.</param>
        public void ShowFolderCard(string folderId)
        {
            CUtilities.logMethodStart();

            try
            {
                // An empty id returns without a vault call.
                if (string.IsNullOrWhiteSpace(folderId)) return;

                var methodCallDoc = GetMethodCallDocument("showFolderCards");
                var addFolderDoc = GetMethodCallDocument("showFolderCard");
                methodCallDoc.Children.Add(addFolderDoc);
                XPlm.XplmObjectsConverter.SetFieldValue(addFolderDoc, "FolderID", folderId);

                CGlobal.InvokePDM(methodCallDoc);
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
        /// Uses the "Update" action with no entries, so the named dictionary is created if missing.
        /// Returns the name when ResultID is "0", otherwise null.
        /// </summary>
        public string GetOrCreateDictionary(string dictionaryName)
        {
            CUtilities.logMethodStart();
            try
            {
                var methodCallDoc = GetMethodCallDocument("changeDictionaries");
                var dictionaryDoc = GetMethodCallDocument("updateDictionary");
                methodCallDoc.Children.Add(dictionaryDoc);
                XPlm.XplmObjectsConverter.SetFieldValue(dictionaryDoc, "DictionaryName", dictionaryName);
                XPlm.XplmObjectsConverter.SetFieldValue(dictionaryDoc, "DictionaryAction", "Update");

                var retDoc = CGlobal.InvokePDM(methodCallDoc);

                if (retDoc != null && retDoc.Children != null && retDoc.Children.Count > 0)
                {
                    if (XPlm.XplmObjectsConverter.GetFieldValue(retDoc.Children[1], "ResultID").EqualsWith("0"))
                    {
                        return dictionaryName;
                    }
                    else
                    {
                        return null;
                    }
                }
                else
                {
                    return null;
                }
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
                return null;
            }
            finally
            {
                CUtilities.logMethodEnd();
            }
        }

        public void SetDictionaryString(string dictionary, string key, string value)
        {
            CUtilities.logMethodStart();
            try
            {
                var methodCallDoc = GetMethodCallDocument("changeDictionaries");
                var dictionaryDoc = GetMethodCallDocument("updateDictionary");
                methodCallDoc.Children.Add(dictionaryDoc);
                XPlm.XplmObjectsConverter.SetFieldValue(dictionaryDoc, "DictionaryName", dictionary);
                XPlm.XplmObjectsConverter.SetFieldValue(dictionaryDoc, "DictionaryAction", "Update");

                // The entry is written to the outer method document's DictionaryEntries structure,
                // not to the child dictionary document.
                var dictionaryEntriesStruct = methodCallDoc.ParameterList.getStructure("DictionaryEntries");
                if (dictionaryEntriesStruct == null)
                {
                    throw new IntegrationException("SetDictionaryString. DictionaryEntries structure is null.");
                }
                // The collection is replaced, so only this one key and value are sent per call.
                dictionaryEntriesStruct.FieldCollection = new CFieldCollectionClass();
                dictionaryEntriesStruct.FieldCollection.AddField(key, value);

                CGlobal.InvokePDM(methodCallDoc);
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
        /// Reads with the "Read" action. Returns null when the key is absent, when ResultID is not
        /// "0", or on error.
        /// </summary>
        public string GetDictionaryString(string dictionary, string key)
        {
            CUtilities.logMethodStart();
            try
            {
                var methodCallDoc = GetMethodCallDocument("changeDictionaries");
                var dictionaryDoc = GetMethodCallDocument("updateDictionary");
                methodCallDoc.Children.Add(dictionaryDoc);
                XPlm.XplmObjectsConverter.SetFieldValue(dictionaryDoc, "DictionaryName", dictionary);
                XPlm.XplmObjectsConverter.SetFieldValue(dictionaryDoc, "DictionaryAction", "Read");

                var retDoc = CGlobal.InvokePDM(methodCallDoc);

                if (retDoc != null && retDoc.Children != null && retDoc.Children.Count > 0)
                {
                    if (XPlm.XplmObjectsConverter.GetFieldValue(retDoc.Children[1], "ResultID").EqualsWith("0"))
                    {
                        // The entries are read from the first child result, not from the outer
                        // response.
                        var dictionaryStruct = retDoc.Children[1].ParameterList.getStructure("DictionaryEntries");
                        return dictionaryStruct.getFieldByName(key)?.StringValue;
                    }
                    else
                    {
                        return null;
                    }
                }
                else
                {
                    return null;
                }
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
                return null;
            }
            finally
            {
                CUtilities.logMethodEnd();
            }
        }
        #endregion
    }
}
