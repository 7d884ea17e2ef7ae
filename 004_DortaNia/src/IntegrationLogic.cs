/*
 * Links the active PCB project and its files to an SWPDM vault. It opens and closes the vault
 * session, stores and restores PDM ids in project metadata, builds temporary view folders, and
 * pushes library parts and project files into the vault. GetActiveProjectAndCheckLink loads a
 * project and restores its ids through UpdateProjectFilesFromMetadata, which reads the same
 * "file_N" layout that SaveProjectMetadata writes. The session lives in m_connected plus the
 * CGlobal vault name, user and local vault dir filled by connect. The path helpers depend on
 * CGlobal.LocalVaultDir, so they need a successful connect first.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;
using SolidworksPCBCommon;
using SolidworksPCBCommon.Configs;
using SolidworksPCBCommon.Configs.Elements;
using SolidworksPCBCommon.Configs.Sections;
using SolidworksPCBCommon.Rules;
using CalroTec;
using GarleVo.SWPCB;
using GarleVo.SWPCB.BOM;
using GarleVo.FenraTra;

namespace DortaNia
{
  [ComVisible(false)]
  public static class IntegrationLogic
  {
    /// <summary>
    /// Records whether connect opened a session. connect checks it to decide whether to reconnect,
    /// and disconnect checks it to skip teardown when no session is open.
    /// </summary>
    private static bool m_connected = false;
    /// <summary>
    /// File-name stem for parts with no name of their own. Such parts go straight into the library
    /// folder and are skipped when vault variables are pushed.
    /// </summary>
    public const string UNASSIGNED_PART_NAME = "unassigned_part";

    /// <summary>
    /// Tells the user and returns null when there is no active project or the project has no
    /// location. With checkLink set, it also returns null when the metadata holds no archive PDM
    /// id. Otherwise it returns an archive whose PDM ids are already restored.
    /// </summary>
    public static ProjectArchive GetActiveProjectAndCheckLink(bool checkLink = true)
    {
      CUtilities.log(3, "GetActiveProject started", false);
      IXPlmDocument activeProject = CGlobal.xplmCAD.GetActiveProject();
      if (activeProject == null)
      {
        CGlobal.UiProvider.ShowInfo("No active project exists");
        return null;
      }
      Project project = XplmObjectsConverter.ConvertToProject(activeProject);
      if (project.Location == null)
      {
        CGlobal.UiProvider.ShowInfo("No active project exists");
        return null;
      }
      CUtilities.log(3, "GetActiveProject complete", false);
      project.LoadMetadata();
      ProjectArchive projectArchive = new ProjectArchive(project);
      // This must run before the PlmId check, because this method fills PlmId only from metadata.
      IntegrationLogic.UpdateProjectFilesFromMetadata(projectArchive);
      if (checkLink && string.IsNullOrWhiteSpace(projectArchive.PlmId))
      {
        CGlobal.UiProvider.ShowInfo("Project is not saved to SWPDM. Please execute Check In.");
        return null;
      }
      return projectArchive;
    }

    public static bool IsFileCheckedOutByCurrentUser(ProjectFile projectFile)
    {
      CUtilities.log(3, "IsFileCheckedOutByCurrentUser started for file " + projectFile.PlmFileName, false);
      if (!projectFile.ReservedInPlm)
      {
        CUtilities.log(3, "File not checked out", false);
        return false;
      }
      string currentUserName = CGlobal.CurrentUser;
      // When the stored owner contains '<', the machine name is appended before comparing. For
      // example, user "eng1" on machine "WS1" is compared as "eng1 <WS1>".
      if (projectFile.ReservedByUser.Contains("<"))
        currentUserName = currentUserName + " <" + Environment.MachineName + ">";
      CUtilities.log(3, "File reserved by user " + projectFile.ReservedByUser + ". Current user " + currentUserName + " ", false);
      return StringExtension.EqualsWith(projectFile.ReservedByUser, currentUserName);
    }

    /// <summary>
    /// A file lacking either id returns false without a vault query. Otherwise the file counts as
    /// deleted when the state query throws an IntegrationException wrapping a
    /// NullReferenceException or the HRESULT tested below. It also counts as deleted when the query
    /// leaves PlmPath blank.
    /// </summary>
    public static bool IsFileDeletedFromPDM(ProjectFile projectFile)
    {
      bool flag = false;
      string plmId = projectFile.PlmId;
      string plmFolderId = projectFile.PlmFolderId;
      if (plmId.Length > 0 && plmFolderId.Length > 0)
      {
        try
        {
          CGlobal.xplmSwPdm.GetFileStateFromPdm(projectFile);
        }
        catch (IntegrationException ex)
        {
          if (ex.InnerException is NullReferenceException || (ex.InnerException != null && ex.InnerException.HResult == -2147220927))
          {
            flag = true;
            // This flag is what CheckFilesExistInPDM reads to decide which files to unlink.
            projectFile.IntegrationContext["DeletedFromVault"] = true;
            return flag;
          }
        }
        flag = string.IsNullOrWhiteSpace(projectFile.PlmPath);
      }
      return flag;
    }

    /// <summary>
    /// Queries all files in one batch, then unlinks each file whose context carries a true
    /// DeletedFromVault flag.
    /// </summary>
    public static void CheckFilesExistInPDM(List<ProjectFile> filesList)
    {
      CGlobal.xplmSwPdm.GetFilesStateFromPdm<ProjectFile>(filesList);
      foreach (ProjectFile file in filesList)
      {
        if (file.IntegrationContext.ContainsKey("DeletedFromVault") && (bool) file.IntegrationContext["DeletedFromVault"])
          file.UnlinkFromPLM();
      }
    }

    /// <summary>
    /// Strips the vault root from a local path. For example, LocalVaultDir "C:\Vault" and path
    /// "C:\Vault\Proj\A" give "Proj\A". A blank input comes back unchanged. The result is null when
    /// no vault dir is known or the path doesn't contain it.
    /// </summary>
    public static string GetPdmRelativePath(string localPath)
    {
      if (string.IsNullOrWhiteSpace(localPath))
        return localPath;
      if (string.IsNullOrWhiteSpace(CGlobal.LocalVaultDir))
        return null;
      int index = localPath.IndexOf(CGlobal.LocalVaultDir);
      if (index < 0)
        return null;
      // The +1 also removes the separator after the vault root, so the result has no leading
      // backslash.
      return localPath.Remove(index, CGlobal.LocalVaultDir.Length + 1);
    }

    /// <summary>
    /// Rewrites all project metadata from scratch. The vault name always goes under "General", and
    /// PDM ids are written only for objects that are linked.
    /// </summary>
    public static void SaveProjectMetadata(ProjectArchive projectArchive, string vaultName)
    {
      Project project = projectArchive.Project;
      if (project == null)
        return;
      // Clearing first means file_N sections left by an earlier, longer save can't survive and be
      // read back.
      project.ClearMetadata();
      project.SetMetadataProperty("General", "Vault", vaultName);
      if (!string.IsNullOrWhiteSpace(projectArchive.PlmId))
      {
        project.SetMetadataProperty("projectarchive", "CadFileName", projectArchive.CadFileName);
        project.SetMetadataProperty("projectarchive", "PdmFileId", projectArchive.PlmId);
        project.SetMetadataProperty("projectarchive", "PdmFolderId", projectArchive.PlmFolderId);
      }
      if (!string.IsNullOrWhiteSpace(project.PlmFolderId))
        project.SetMetadataProperty("project", "PdmFolderId", project.PlmFolderId);
      if (!string.IsNullOrWhiteSpace(project.PlmPath))
      {
        string pdmRelativePath = IntegrationLogic.GetPdmRelativePath(project.PlmPath);
        project.SetMetadataProperty("project", "PdmFolderPath", pdmRelativePath);
      }
      project.SetMetadataProperty("project", "Readonly", projectArchive.Project.Readonly.ToString());
      // Numbering covers linked files only and runs without gaps, because the reader stops at the
      // first missing section. For example, linked A, unlinked B and linked C are stored as
      // file_1=A and file_2=C.
      int fileNumber = 1;
      foreach (ProjectFile current in project.GetProjectFilesList())
      {
        if (!string.IsNullOrWhiteSpace(current.PlmId))
        {
          string sectionName = string.Format("file_{0}", fileNumber++);
          project.SetMetadataProperty(sectionName, "CadFileName", current.MetadataId);
          project.SetMetadataProperty(sectionName, "PdmFileId", current.PlmId);
          project.SetMetadataProperty(sectionName, "PdmFolderId", current.PlmFolderId);
        }
      }
      project.SaveMetadata();
    }

    /// <summary>
    /// Reverses SaveProjectMetadata, putting archive, project and per-file PDM ids back onto the
    /// objects.
    /// </summary>
    public static void UpdateProjectFilesFromMetadata(ProjectArchive projectArchive)
    {
      Project project = projectArchive.Project;
      projectArchive.PlmId = project.GetMetadataProperty("projectarchive", "PdmFileId");
      projectArchive.PlmFolderId = project.GetMetadataProperty("projectarchive", "PdmFolderId");
      project.PlmFolderId = project.GetMetadataProperty("project", "PdmFolderId");
      string pdmFolderPath = project.GetMetadataProperty("project", "PdmFolderPath");
      // The stored folder path is relative, so it is rebuilt against the local vault dir: "Proj"
      // becomes "C:\Vault\Proj". It is kept as is when blank, already rooted, or when no vault dir
      // is known.
      project.PlmPath = string.IsNullOrWhiteSpace(pdmFolderPath) || string.IsNullOrWhiteSpace(CGlobal.LocalVaultDir) || Path.IsPathRooted(pdmFolderPath) ? pdmFolderPath : Path.Combine(CGlobal.LocalVaultDir, pdmFolderPath);
      bool result = false;
      // A missing or unparsable Readonly value leaves result false.
      bool.TryParse(project.GetMetadataProperty("project", "Readonly"), out result);
      project.Readonly = result;
      List<ProjectFile> projectFilesList = project.GetProjectFilesList();
      if (projectFilesList.Count == 0)
        return;
      int fileNumber = 1;
      string format = "file_{0}";
      string sectionName = string.Format(format, fileNumber);
      string fileNameFromMeta = project.GetMetadataProperty(sectionName, "CadFileName");
      // Reads file_1, file_2 and so on up to the first section with no CadFileName. An entry whose
      // MetadataId matches no current file is skipped, but the loop goes on.
      while (!string.IsNullOrWhiteSpace(fileNameFromMeta))
      {
        ProjectFile projectFile = projectFilesList.Find(file => file.MetadataId != null && file.MetadataId.Equals(fileNameFromMeta));
        if (projectFile != null)
        {
          projectFile.PlmId = project.GetMetadataProperty(sectionName, "PdmFileId");
          projectFile.PlmFolderId = project.GetMetadataProperty(sectionName, "PdmFolderId");
        }
        ++fileNumber;
        sectionName = string.Format(format, fileNumber);
        fileNameFromMeta = project.GetMetadataProperty(sectionName, "CadFileName");
      }
    }

    /// <summary>
    /// With a project, its stored vault replaces the vaultName argument. A new session opens when
    /// no project is given, when that vault differs from the current one, or when nothing is
    /// connected yet; otherwise the session is reused. Exceptions are logged and reported as false.
    /// </summary>
    public static bool connect(Project project = null, string vaultName = null)
    {
      bool flag;
      try
      {
        if (project != null)
          vaultName = project.GetMetadataProperty("General", "Vault");
        if (project == null || !StringExtension.EqualsWith(CGlobal.CurrentVaultName, vaultName) || !IntegrationLogic.m_connected)
        {
          // The flag is cleared first so that a failed Connect leaves it false.
          IntegrationLogic.m_connected = false;
          CUtilities.logStart();
          // Disconnecting before Connect keeps a vault switch from leaving the old session open.
          CGlobal.xplmSwPdm.Disconnect();
          // A successful Connect fills the CGlobal vault name, user and local vault dir that the
          // rest of this class reads.
          if (!CGlobal.xplmSwPdm.Connect(vaultName, out CGlobal.CurrentVaultName, out CGlobal.CurrentUser, out CGlobal.LocalVaultDir))
            return false;
          IntegrationLogic.m_connected = true;
          CUtilities.logEnd();
        }
        // The configuration is reloaded on every successful call, but only once SWPDMConfigManager
        // has been initialized.
        if (IntegrationLogic.m_connected && SWPDMConfigManager.IsInitialized())
          SWPDMConfigManager.SwpcbConfig(true);
        flag = IntegrationLogic.m_connected;
      }
      catch (Exception ex)
      {
        CUtilities.errorhandler(ex);
        flag = false;
      }
      return flag;
    }

    /// <summary>
    /// Clears the global session values only while connected. It returns true even when no session
    /// was open, and false only on an exception.
    /// </summary>
    public static bool disconnect()
    {
      bool flag;
      try
      {
        CUtilities.logStart();
        if (IntegrationLogic.m_connected)
        {
          CGlobal.xplmSwPdm.Disconnect();
          CGlobal.CurrentVaultName = string.Empty;
          CGlobal.LocalVaultDir = string.Empty;
          CGlobal.CurrentUser = string.Empty;
          CGlobal.CurrentSessionName = string.Empty;
          IntegrationLogic.m_connected = false;
        }
        flag = true;
      }
      catch (Exception ex)
      {
        CUtilities.errorhandler(ex);
        flag = false;
      }
      finally
      {
        CUtilities.logEnd();
      }
      return flag;
    }

    /// <summary>
    /// Reads the archive's vault version by its path. A blank version becomes 0 and a negative one
    /// is clamped to 0. Any failure, including a non-numeric version, falls back to the temp base
    /// plus the bare projectName, with no "View" prefix or uniqueness suffix.
    /// </summary>
    public static string GetTmpProjectFolderNameWithPdmVersion(
      string projectArchivePath,
      string projectName)
    {
      try
      {
        ProjectArchive projectArchive = new ProjectArchive();
        projectArchive.PlmPath = projectArchivePath;
        CGlobal.xplmSwPdm.GetFileStateFromPdm(projectArchive);
        int result = 0;
        if (!string.IsNullOrWhiteSpace(projectArchive.PlmVersion))
          result = int.Parse(projectArchive.PlmVersion);
        if (result < 0)
          result = 0;
        return IntegrationLogic.GetTmpProjectFolder(result, projectName);
      }
      catch (Exception ex)
      {
        CUtilities.log(INFORMATIONLEVEL.ERROR, ex);
        return Path.Combine(IntegrationLogic.GetTmpProjectFolderBase(), projectName);
      }
    }

    /// <summary>
    /// Returns the first folder name not yet on disk, for example "View_v3_Board", then
    /// "View_v3_Board_1", then "View_v3_Board_2". It does not create the folder.
    /// </summary>
    public static string GetTmpProjectFolder(int projectArchiveVersion, string projectName)
    {
      string tmpPath = Path.Combine(IntegrationLogic.GetTmpProjectFolderBase(), IntegrationLogic.GetProjectNameForReadonlyCase(projectName, projectArchiveVersion));
      string folderPath = tmpPath;
      int suffixNumber = 1;
      while (Directory.Exists(folderPath))
      {
        folderPath = tmpPath + string.Format("_{0}", suffixNumber);
        ++suffixNumber;
      }
      return folderPath;
    }

    private static string GetTmpProjectFolderBase()
    {
      return Path.Combine(GlobalConst.GET_TMP_FOLDER());
    }

    /// <summary>
    /// For example, ("Board", 3) gives "View_v3_Board", and version 0 or below gives "View_Board".
    /// </summary>
    public static string GetProjectNameForReadonlyCase(string projectName, int pdmVersion)
    {
      StringBuilder stringBuilder = new StringBuilder();
      stringBuilder.Append("View");
      if (pdmVersion > 0)
        stringBuilder.Append("_v").Append(pdmVersion);
      stringBuilder.Append("_").Append(projectName);
      return stringBuilder.ToString();
    }

    /// <summary>
    /// Renames the file within its own directory and keeps its last extension. File.Move throws if
    /// the target name already exists.
    /// </summary>
    public static string RenameProjectToReadonlyName(string prjPcbPath, int pdmVersion = 0)
    {
      string extension = Path.GetExtension(prjPcbPath);
      string readonlyFileName = IntegrationLogic.GetProjectNameForReadonlyCase(StringUtil.GetFileNameWithoutExtensions(prjPcbPath), pdmVersion) + extension;
      string destFileName = Path.Combine(Path.GetDirectoryName(prjPcbPath), readonlyFileName);
      CUtilities.log(50, "Renaming project file " + prjPcbPath + " to " + destFileName, false);
      File.Move(prjPcbPath, destFileName);
      return destFileName;
    }

    public static string GetProjectNameFromArchive(string projectArchive)
    {
      return Path.GetFileNameWithoutExtension(projectArchive);
    }

    /// <summary>
    /// Gives each part a vault path under the library folder and matches the parts against vault
    /// files found there. It then adds the unmatched parts and, for linked parts whose mapped
    /// values differ, checks out, sets variables and checks in. It returns false only for a null or
    /// empty list.
    /// </summary>
    public static bool SynchronizeParts(string libraryFolder, List<Component> partsList)
    {
      if (partsList == null || partsList.Count == 0)
        return false;
      // A relative library folder is resolved against the connected vault's local dir.
      if (!Path.IsPathRooted(libraryFolder))
        libraryFolder = Path.Combine(CGlobal.LocalVaultDir, libraryFolder);
      foreach (Component part in partsList)
      {
        string folderPath = part.CalculatePlmPath();
        string fileName = part.CalculatePlmFileName(IntegrationLogic.UNASSIGNED_PART_NAME);
        if (IntegrationLogic.IsUnassignedPart(fileName))
          folderPath = "";
        string path = libraryFolder;
        if (!string.IsNullOrWhiteSpace(folderPath))
          path = Path.Combine(path, folderPath);
        path = Path.Combine(path, fileName);
        part.PlmPath = path;
        part.PlmFileName = fileName;
      }
      List<ProjectFile> pdmParts = null;
      if (Directory.Exists(libraryFolder))
        pdmParts = CGlobal.xplmSwPdm.SearchForFiles("%." + partsList[0].Extension, libraryFolder);
      else
        pdmParts = new List<ProjectFile>();
      foreach (ProjectFile pdmPart in pdmParts)
      {
        // Matching compares full paths and ignores case.
        Component component = partsList.Find(part => pdmPart.PlmPath.Equals(part.PlmPath, StringComparison.OrdinalIgnoreCase));
        if (component != null)
        {
          component.PlmId = pdmPart.PlmId;
          component.PlmFolderId = pdmPart.PlmFolderId;
          component.PlmFileName = pdmPart.PlmFileName;
          component.ReservedInPlm = pdmPart.ReservedInPlm;
        }
      }
      // Parts still without a PlmId after matching go through the add dialog and are added.
      List<Component> newParts = partsList.FindAll(part => StringExtension.IsEmpty(part.PlmId));
      CGlobal.xplmSwPdm.ShowAddFilesDialog<Component>(newParts, false);
      CGlobal.xplmSwPdm.AddFiles<Component>(newParts);
      // This list is built after AddFiles, so it holds every part whose PlmId is set by that
      // point.
      List<Component> linkedParts = partsList.FindAll(part => !StringExtension.IsEmpty(part.PlmId));
      if (linkedParts.Count > 0)
      {
        List<string> variableNames = new List<string>();
        foreach (PropertyMappingRule rule in IntegrationLogic.GetMappingValues(linkedParts[0], MappingDirection.ToPLM))
        {
          // The third element of ParseRule's result is used as the vault variable name. The names
          // come from the first linked part's rules and are fetched for all linked parts.
          string variableName = RuleEvaluator.ParseRule(rule.Target)[2];
          if (!StringExtension.IsEmpty(variableName))
            variableNames.Add(variableName);
        }
        CGlobal.xplmSwPdm.GetFilesVariables<Component>(linkedParts, variableNames);
      }
      List<Component> changedParts = new List<Component>();
      foreach (Component component in linkedParts)
      {
        if (!IntegrationLogic.IsUnassignedPart(component.PlmFileName))
        {
          foreach (PropertyMappingRule current in IntegrationLogic.GetMappingValues(component, MappingDirection.ToPLM))
          {
            string variableName = RuleEvaluator.ParseRule(current.Target)[2];
            // A variable counts as changed when the part lacks it or holds a different value. A
            // part is added once for each changed variable, so changedParts can hold duplicates.
            if (!StringExtension.IsEmpty(variableName) && (!component.PlmProperties.ContainsKey(variableName) || !StringExtension.EqualsWith(component.PlmProperties[variableName], current.Source)))
            {
              component.PlmProperties[variableName] = current.Source;
              changedParts.Add(component);
            }
          }
        }
      }
      // Only parts not already reserved are checked out, but every changed part gets its variables
      // set and is checked in.
      List<Component> partsToCheckout = changedParts.FindAll(part => !part.ReservedInPlm);
      CGlobal.xplmSwPdm.CheckoutFiles<Component>(partsToCheckout, false);
      CGlobal.xplmSwPdm.SetFilesVariables<Component>(changedParts);
      CGlobal.xplmSwPdm.CheckInFiles<Component>(changedParts, false);
      return true;
    }

    /// <summary>
    /// Compares the stem with all extensions removed, so "unassigned_part.a.b" also matches.
    /// </summary>
    private static bool IsUnassignedPart(string fileName)
    {
      return IntegrationLogic.UNASSIGNED_PART_NAME.Equals(StringUtil.GetFileNameWithoutExtensions(fileName));
    }

    /// <summary>
    /// First checks out the files that are linked, not already reserved and not flagged AddToVault.
    /// It then overwrites the vault copy with the local CAD file for every file that has a CadPath,
    /// a PlmPath and a PlmId.
    /// </summary>
    public static void UpdateFilesInVault<T>(List<T> projectFiles) where T : ProjectFile
    {
      List<ProjectFile> filesToCheckout = new List<ProjectFile>();
      foreach (T projectFile1 in projectFiles)
      {
        ProjectFile item = projectFile1;
        if (!item.GetIntegrationContextFlag("AddToVault") && !item.ReservedInPlm && !string.IsNullOrWhiteSpace(item.PlmId))
          filesToCheckout.Add(item);
      }
      CGlobal.xplmSwPdm.CheckoutFiles<ProjectFile>(filesToCheckout, false);
      foreach (T projectFile2 in projectFiles)
      {
        ProjectFile item = projectFile2;
        if (!StringExtension.IsEmpty(item.CadPath) && !StringExtension.IsEmpty(item.PlmPath) && !StringExtension.IsEmpty(item.PlmId))
          File.Copy(item.CadPath, item.PlmPath, true);
      }
    }

    /// <summary>
    /// Returns without changes when no configuration is loaded, the object is null, or no entry
    /// exists for its model id. Mapping rules are appended rather than replaced, so repeated calls
    /// on the same object add up.
    /// </summary>
    public static void SetObjectConfigRules(BaseIntegrationObject integrationObject)
    {
      SwpcbConfigurationSection swpcbConfigurationSection = SWPDMConfigManager.SwpcbConfig(false);
      if (swpcbConfigurationSection == null || integrationObject == null)
        return;
      string modelId = IntegrationLogic.GetModelId(integrationObject);
      if (integrationObject is Project)
      {
        FolderConfiguration folderConfiguration = swpcbConfigurationSection.Folders[modelId];
        if (folderConfiguration == null)
          return;
        // Projects take the naming rule, default root folder and field mappings from the folder
        // configuration. Every other type takes the file settings below instead.
        integrationObject.GetConfigRules().PlmNamingRule = folderConfiguration.NameRule;
        integrationObject.GetConfigRules().OtherRules["DefaultRootFolder"] = folderConfiguration.DefaultRootFolder;
        IntegrationLogic.SetPropertyMappingRules(folderConfiguration.Fields, integrationObject.GetConfigRules());
      }
      else
      {
        FileConfiguration fileConfiguration = swpcbConfigurationSection.Files[modelId];
        if (fileConfiguration == null)
          return;
        ObjectConfigRules configRules = integrationObject.GetConfigRules();
        configRules.PlmNamingRule = fileConfiguration.NameRule;
        configRules.PlmSubFolderRule = fileConfiguration.SubFolder;
        configRules.PlmExtensionRule = fileConfiguration.Extension;
        configRules.DoExport = fileConfiguration.DoExport;
        IntegrationLogic.SetPropertyMappingRules(fileConfiguration.Fields, configRules);
      }
    }

    private static void SetPropertyMappingRules(
      FieldsConfiguration fields,
      ObjectConfigRules modelConfigRules)
    {
      foreach (FieldConfiguration field in (BasicConfigCollection) fields)
      {
        PropertyMappingRule propertyMappingRule = new PropertyMappingRule();
        propertyMappingRule.CadSide = field.Cad;
        propertyMappingRule.PlmSide = field.Pdm;
        // Any direction other than Cad2Pdm becomes ToCAD.
        propertyMappingRule.MappingDirection = field.MappingDirection == FieldMappingDirection.Cad2Pdm ? MappingDirection.ToPLM : MappingDirection.ToCAD;
        modelConfigRules.PropertyMappingRules.Add(propertyMappingRule);
      }
    }

    /// <summary>
    /// Each supported type maps to a fixed configuration key, and a BOM header is split by its
    /// variant flag. An unlisted type throws.
    /// </summary>
    private static string GetModelId(BaseIntegrationObject integrationObject)
    {
      string modelId;
      if (integrationObject is Project)
        modelId = "Project";
      else if (integrationObject is ProjectArchive)
        modelId = "ProjectArchive";
      else if (integrationObject is BomHeader)
        modelId = !((BomHeader) integrationObject).IsVariantSpecific ? "BomHeaderProject" : "BomHeaderVariant";
      else if (integrationObject is Component)
        modelId = "PurchasedPart";
      else if (integrationObject is Output)
        modelId = "Output";
      else if (integrationObject is PcbBoard)
        modelId = "PcbBoard";
      else
        throw new IntegrationException("SetObjectConfigRules. Unknown Object type is passed");
      return modelId;
    }

    /// <summary>
    /// Returns new rules whose Source holds the value evaluated against the object's rule context.
    /// The object's stored rules keep their unevaluated sources.
    /// </summary>
    public static List<PropertyMappingRule> GetMappingValues(
      BaseIntegrationObject integrationObject,
      MappingDirection mappingDirection)
    {
      List<PropertyMappingRule> propertyMappingRuleList = mappingDirection == MappingDirection.ToPLM ? integrationObject.GetConfigRules().ToPLM() : integrationObject.GetConfigRules().ToCAD();
      RuleEvaluator ruleEvaluator = new RuleEvaluator((Dictionary<string, object>) integrationObject.GetRuleContext());
      List<PropertyMappingRule> propertyMappingRuleList1 = new List<PropertyMappingRule>();
      foreach (PropertyMappingRule propertyMappingRule1 in propertyMappingRuleList)
      {
        PropertyMappingRule propertyMappingRule2 = new PropertyMappingRule();
        propertyMappingRule2.Target = propertyMappingRule1.Target;
        propertyMappingRule2.Source = ruleEvaluator.EvaluateRule(propertyMappingRule1.Source, false);
        propertyMappingRuleList1.Add(propertyMappingRule2);
      }
      return propertyMappingRuleList1;
    }

    public static void AttributeMappingPlmToCad(BaseIntegrationObject integrationObject)
    {
      List<PropertyMappingRule> mappingValues = IntegrationLogic.GetMappingValues(integrationObject, MappingDirection.ToCAD);
      CGlobal.xplmCAD.SetProperties(integrationObject, mappingValues);
    }

    /// <summary>
    /// Builds a map from variable name to evaluated value, where a later rule with the same
    /// variable wins. Only a Project has it written as folder variables; for any other type the
    /// method returns before writing.
    /// </summary>
    public static void AttributeMappingCadToPlm(BaseIntegrationObject integrationObject)
    {
      List<PropertyMappingRule> mappingValues = IntegrationLogic.GetMappingValues(integrationObject, MappingDirection.ToPLM);
      Dictionary<string, string> dictionary = new Dictionary<string, string>();
      foreach (PropertyMappingRule propertyMappingRule in mappingValues)
      {
        string[] strArray = RuleEvaluator.ParseRule(propertyMappingRule.Target);
        if (!StringExtension.IsEmpty(strArray[2]))
          dictionary[strArray[2]] = propertyMappingRule.Source;
      }
      if (!(integrationObject is Project))
        return;
      CGlobal.xplmSwPdm.SetFolderVariables(integrationObject.PlmFolderId, dictionary, "");
    }
  }
}
