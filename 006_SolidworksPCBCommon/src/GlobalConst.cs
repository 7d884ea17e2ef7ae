/*
 * Central string constants for the integration: data element and key names, project and output
 * attribute keys, context flag names, variable prefixes, and two helpers that build temporary
 * folder paths. Because these are public const values, C# copies them into every assembly compiled
 * against this one, so a changed value reaches those assemblies only after they are rebuilt. The
 * value, not the constant's name, is the text that gets written or looked up.
 */
using System.IO;

namespace SolidworksPCBCommon
{
    public static class GlobalConst
    {
        /// <summary>
        /// Kept as a literal string and not parsed anywhere here.
        /// </summary>
        public const string RELEASE_VERSION = "2022 SP0";


        /// <summary>
        /// Contains an environment-variable token that is not expanded here. A caller has to expand
        /// it, for example with Environment.ExpandEnvironmentVariables, before using it as a path.
        /// </summary>
        public const string USER_SETTINGS_DIR = "%AppData%\\SOLIDWORKS\\SOLIDWORKS PDM Integrations";


        public const string XPlmHeaderName = "XPlmHeader";
        public const string XPlmCollaborationStructureName = "XPlmCollaboration";
        public const string XPlmOutputStateName = "OutputState";


        //*****************************
        //*****************************
        // Xml Data structures and fields
        //*****************************
        //*****************************
        public const string XPlmModelFullName = "ModelFullName";
        public const string XPlmSourceFullName = "SourceFullName";
        public const string XPlmTargetPathName = "TargetPath";
        public const string XPlmVersionName = "Version";
        public const string XPlmFileID = "FileID";
        public const string XPlmFolderID = "FolderID";
        public const string XPlmVariableSetName = "VariableSet";
        public const string XPlmNewName = "NewName";

        public const string XPlmFunctionModule = "functionmodule";
        public const string XPlmResultIDName = "ResultID";
        public const string XPlmResultName = "Result";

        public const string SWPCBProjectDirectory = "ProjectDirectory";
        public const string SWPCBProjectArchive = "ProjectArchive";

        /// <summary>
        /// Several values differ from their constant names: SWPCBPrjResetVaultID holds
        /// "ProjectResetGUID". When tracing stored data, search for the value string rather than
        /// the constant name.
        /// </summary>
        public const string SWPCBPrjFilePath = "ProjectFilePath";
        public const string SWPCBPrjOutputPath = "ProjectOutputPath";
        public const string SWPCBPrjReadonly = "ProjectReadonly";
        public const string SWPCBPrjResetVaultID = "ProjectResetGUID";

        public const string SWPCBFileCadName = "FileCadName";
        public const string SWPCBFileCadPath = "FileCadPath";

        public const string SWPCBFileExtension = "FileExtension";

        public const string SWPCBOutputPdfName = "Project Pdf";
        public const string SWPCBOutputPregenName = "pregenerated";

        public const string SWPCBOutputerName = "OutputerName";
        public const string SWPCBOutputType = "OutputType";
        public const string SWPCBOutputUiName = "OutputUIName";
        public const string SWPCBOutputFolderName = "OutputFolderName";
        public const string SWPCBOutputRequireArchive = "OutputRequireArchive";
        public const string SWPCBOutputRequireCompile = "OutputRequireCompile";
        public const string SWPCBOutputCanGenerateFiles = "OutputCanGenerateFiles";
        public const string SWPCBOutputCanGenerateReport = "OutputCanGenerateReport";
        public const string SWPCBOutputCanGenerateNetlist = "OutputCanGenerateNetlist";

        public const string SWPCBProject = "Project";
        public const string SWPCBVariant = "Variant";
        public const string SWPCBVariantDescription = "VariantDescription";
        public const string SWPCBVariantName = "VariantName";

        public const string SWPCBCadPropertiesName = "CadProperties";


        /// <summary>
        /// Builds a fixed subfolder path under the current user's temp directory on each call.
        /// Nothing here creates the folder, so callers must create it before writing.
        /// </summary>
        public static string GET_TMP_FOLDER() { return Path.Combine(Path.GetTempPath(), "SWPCB-SWPDM"); }
        /// <summary>
        /// Nested one level under GET_TMP_FOLDER, so deleting that folder also removes this one.
        /// </summary>
        public static string GET_TMP_FILES_FOLDER() { return Path.Combine(GET_TMP_FOLDER(), "TMP_FILES"); }

        //*****************************
        //*****************************
        // Integration Attributes
        //*****************************
        //*****************************
        public const string SWPDMContextAddToVault = "AddToVault";
        /// <summary>
        /// These values also differ from their constant names ("DeletedFromVault", "ShowInBom"). A
        /// flag stored in IntegrationContext under one of these keys must hold a bool, because
        /// GetIntegrationContextFlag casts it.
        /// </summary>
        public const string SWPDMContextDeletedFile = "DeletedFromVault";
        public const string SWPDMContextShowLinkInBOM = "ShowInBom";
        

        //*****************************
        //*****************************
        // Config folders
        //*****************************
        //*****************************
        public const string SWPCBConfigDefaultRootFolder = "DefaultRootFolder";

        //*****************************
        //*****************************
        // Virtual File properties
        //*****************************
        //*****************************
        public const string Virtual_File_Extension = ".cvd";
        

        public const string CadVariablePrefix = "Property";
        public const string PlmVariablePrefix = "Variable";

        public const string SysVariablePrefix = "System";

       

    }
}
