/*
 * Connects the integration layer to the PCB design workspace reached through DXP.GlobalVars. It
 * looks projects up by file path, reads their files, variants and bill of materials, edits project
 * parameters, zips the project folder and drives output generation. Most public methods resolve
 * the project from the workspace using the projectID path. They then turn workspace objects into
 * the shared Project, ProjectFile, Variant and Component objects through PCBObjectsConverter. Read
 * methods return null or empty lists when a lookup fails, while GetProjectByPath, OpenProject and
 * GenerateOutputs throw. Saving runs workspace commands that act on the focused project, so
 * SetProjectProperties makes its project current before it saves.
 */
using EDP;
using SolidworksPCBCommon;
using SolidworksPCBCommon.Helpers;
using SolidworksPCBCommon.Rules;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using GarleVo.SWPCB.Interfaces;

namespace GarleVo.SWPCB
{
    [ComVisible(false)]
    public class CSwPCB : ISwPCB
    {
        //-----------------------------------------------------------------//
        #region Projects
        public Project GetActiveProject()
        {
            // Three checks each return null: no focused project, an empty project path, or a path
            // with no file on disk; only after all three pass is the project converted.
            IProject focusedProject = DXP.IDXPWorkSpaceHelper.DM_FocusedProject(DXP.GlobalVars.DXPWorkSpace) as IProject;
            if (focusedProject == null)
                return null;
            var prjPath = focusedProject.DM_ProjectFullPath();
            if (prjPath.IsEmpty())
                return null;
            if (!File.Exists(prjPath))
                return null;
            return PCBObjectsConverter.ConvertToProject(focusedProject);
        }

        /// <summary>
        /// Unlike the list getters below, this throws instead of returning an empty result:
        /// ArgumentNullException for a blank path and IntegrationException when the workspace does
        /// not know the path.
        /// </summary>
        public Project GetProjectByPath(string prjPcbPath)
        {
            if (string.IsNullOrWhiteSpace(prjPcbPath))
                throw new ArgumentNullException("GetProjectByPath Project. Path to project is not defined");

            // The ?. turns a workspace that is not an IWorkspace into null, which then takes the
            // same IntegrationException path as an unknown project.
            var project = (DXP.GlobalVars.DXPWorkSpace as IWorkspace)?.DM_GetProjectFromPath(prjPcbPath);
            if (project == null)
                throw new IntegrationException(string.Format("Project can not be found by path {0}", prjPcbPath));

            //return project directly from DXPWorkSpace
            return PCBObjectsConverter.ConvertToProject(project);
        }

        public Project OpenProject(string prjPcbPath, bool resetVaultGuid = false)
        {
            if (string.IsNullOrWhiteSpace(prjPcbPath))
                throw new ArgumentNullException("Open Project. Path to project is not defined");

            // The ManagedProjectGUID key in the Design section is blanked in the project file on
            // disk before DM_OpenProject runs, so the workspace reads the file without it.
            if (resetVaultGuid)
                SetPrjPCBProperty(prjPcbPath, "Design", "ManagedProjectGUID", "");

            var project = (DXP.GlobalVars.DXPWorkSpace as IWorkspace)?.DM_OpenProject(prjPcbPath, true);

            if (project == null)
                throw new IntegrationException("Project can not be opened");

            // The opened project becomes current, so later focused-project commands such as
            // SaveActiveProject act on it.
            project.DM_SetAsCurrentProject();

            return PCBObjectsConverter.ConvertToProject(project);
        }
        
        /// <summary>
        /// Rewrites the project file as a section and key config: the whole file is loaded, one key
        /// in one section is changed, and the result is saved back over the same path.
        /// </summary>
        private void SetPrjPCBProperty(string prjPcbPath, string section, string key, string value)
        {
            var configReader = new ConfigReaderHelper();
            configReader.LoadFromFile(prjPcbPath);
            configReader.SetProperty(section, key, value);
            configReader.SaveToFile(prjPcbPath);
        }

        public List<ProjectFile> GetProjectFiles(string projectID)
        {
            var fileList = new List<ProjectFile>();
            // projectID is the project file path; an unknown path gives an empty list rather than
            // an exception.
            var prj = DXP.IDXPWorkSpaceHelper.DM_GetProjectFromPath(DXP.GlobalVars.DXPWorkSpace, projectID) as IProject;
            if (prj == null)
                return fileList;

            // Each logical document of the project becomes one ProjectFile, in the workspace's
            // index order.
            for (var i = 0; i < prj.DM_LogicalDocumentCount(); i++)
            {
                var file = PCBObjectsConverter.ConvertToFile(prj.DM_LogicalDocuments(i));
                fileList.Add(file);
            }
            return fileList;
        }

        public List<ProjectFile> GetGeneratedFiles(string projectID)
        {
            var fileList = new List<ProjectFile>();
            var prj = DXP.IDXPWorkSpaceHelper.DM_GetProjectFromPath(DXP.GlobalVars.DXPWorkSpace, projectID) as IProject;
            if (prj == null)
                return fileList;

            // Same walk as GetProjectFiles, but over the generated documents instead of the
            // logical ones.
            for (var i = 0; i < prj.DM_GeneratedDocumentCount(); i++)
            {
                var file = PCBObjectsConverter.ConvertToFile(prj.DM_GeneratedDocuments(i));
                fileList.Add(file);
            }
            return fileList;
        }

        //Can not be implemented at the Altium
        public Dictionary<string, string> GetProjectProperties(string projectID)
        {
            throw new NotImplementedException();
        }

        public void SetProjectProperties(string projectID, Dictionary<string, string> properties)
        {
            // An unknown project path makes the whole call return early, with nothing written or
            // saved.
            var prj = DXP.IDXPWorkSpaceHelper.DM_GetProjectFromPath(DXP.GlobalVars.DXPWorkSpace, projectID) as IProject;
            if (prj == null)
                return;
            foreach (var item in properties)
            {
                // parse the file path which is useless for parameters
                var parameterName = RuleEvaluator.ParseRule(item.Key)[2];
                // Each key is parsed as a rule and only element 2 of the result becomes the
                // parameter name, so the rest of the key has no effect on what is written.
                SetProjectProperty(prj, parameterName, item.Value);
            }
            // Making prj current first lets the focused-project save act on the edited project.
            prj.DM_SetAsCurrentProject();
            SaveActiveProject();
        }

        //setting properties need only for generating output.
        public void SetProjectProperty(IProject pcbProject, string propertyName, string propertyValue)
        {
            //idmobject has parameters
            for (int i = 0; i < pcbProject.DM_ParameterCount(); i++)
            {
                var parameter = pcbProject.DM_Parameters(i);
                // Only the first parameter whose name matches is updated, and the method then
                // returns; when none matches, a new parameter is added.
                if(parameter.DM_Name().EqualsWith(propertyName))
                {
                    parameter.DM_SetValue(propertyValue);
                    return;
                }
            }
            pcbProject.DM_AddParameter(propertyName, propertyValue);
        }

        public void SaveActiveProject()
        {
            // Runs a workspace command rather than a save API, so it saves whichever project has
            // focus, not a project chosen by path.
            DXP.Utils.RunCommand("WorkspaceManager:SaveObject", "ObjectKind=FocusedProject");
        }

        public void SaveAll()
        {
            // Same command with ObjectKind=All instead of the focused project.
            DXP.Utils.RunCommand("WorkspaceManager:SaveObject", "ObjectKind=All");
        }

        public void RestoreProject(string pathToArchive)
        {
            //not implemented in altium
            throw new NotImplementedException();
        }

        /// <summary>
        /// Zip filter. It returns false, excluding the file, when the file's immediate folder is
        /// History or __Previews in any letter case, or when its folder path contains .svn
        /// (case-sensitive). For example, C:\Prj\History\Board.PcbDoc is excluded while
        /// C:\Prj\Board.PcbDoc is kept.
        /// </summary>
        private bool ProjectArchiveFileFilter(string fileName)
        {
            var archive = true;
            var dirName = Path.GetDirectoryName(fileName);
            var subDirs = dirName.Split(Path.DirectorySeparatorChar);
            if (subDirs.Length >= 1)
            {
                //do not archive Altium History Folder
                if (subDirs[subDirs.Length - 1].Equals("History", StringComparison.OrdinalIgnoreCase)
                    || subDirs[subDirs.Length - 1].Equals("__Previews", StringComparison.OrdinalIgnoreCase)
                    || dirName.Contains(".svn"))
                    archive = false;
            }
            return archive;
        }

        public string BackupProject(string projectID, string zipPath)
        {
            // projectID is the project file path, so the folder holding that file is what gets
            // zipped.
            var projectDir = Path.GetDirectoryName(projectID);
            
            // Saving first puts pending edits of the focused project on disk before the folder is
            // read.
            SaveActiveProject();

            // An existing archive at zipPath is deleted so the zip is built fresh instead of onto
            // an old file.
            if (File.Exists(zipPath))
                File.Delete(zipPath);
            ZipHelper.ZipDirectory(projectDir, zipPath, false, fileName => ProjectArchiveFileFilter(fileName));
            return zipPath;
        }
        #endregion
        //-----------------------------------------------------------------//
        #region  Get items - BOM, Variants, Files
        public List<Variant> GetVariants(string projectID)
        {
            var variantsList = new List<Variant>();

            var prj = DXP.IDXPWorkSpaceHelper.DM_GetProjectFromPath(DXP.GlobalVars.DXPWorkSpace, projectID) as IProject;
            if (prj == null)
                return variantsList;

            // Variants come from the full project conversion; an unknown path returns an empty
            // list.
            variantsList = PCBObjectsConverter.ConvertToProject(prj).Variants;
            return variantsList;
        }

        public List<Component> GetProjectBom(string projectID)
        {
            var bomList = new List<Component>();

            var prj = DXP.IDXPWorkSpaceHelper.DM_GetProjectFromPath(DXP.GlobalVars.DXPWorkSpace, projectID) as IProject;
            if (prj == null)
                return bomList;

            // The project is compiled every time here, unlike GenerateOutputs, which compiles only
            // when DM_NeedsCompile says so.
            prj.DM_Compile();
            var doc = prj.DM_DocumentFlattened();

            // When DM_DocumentFlattened returns null, the lifted comparison i < null is false, so
            // the loop is skipped and an empty list is returned.
            for (var i = 0; i < doc?.DM_ComponentCount(); i += 1)
            {
                var part = doc.DM_Components(i);
                var component = new Component();
                component.QuantityInBom = 1;
                // The component is added before it is filled in; the list holds the same object,
                // so the converter's changes still show in the result.
                bomList.Add(component);
                PCBObjectsConverter.ConvertPartToComponent(component, part);
            }
            return bomList;
        }

        public List<Component> GetVariantBom(string projectID, string variantID)
        {
            var bomList = new List<Component>();
            
            var prj = DXP.IDXPWorkSpaceHelper.DM_GetProjectFromPath(DXP.GlobalVars.DXPWorkSpace, projectID) as IProject;
            if (prj == null)
                return bomList;

            //search variant by given ID
            IProjectVariant variant = null;
            // Each non-matching variant is reset to null at the end of its pass. After the loop,
            // variant is either the first one whose converted Id equals variantID (ignoring case)
            // or null.
            for (int i = 0; i < prj.DM_ProjectVariantCount(); i++)
            {
                variant = prj.DM_ProjectVariants(i);
                var variantVO = PCBObjectsConverter.ConvertToVariant(variant, prj);
                if (string.Equals(variantID, variantVO.Id, StringComparison.OrdinalIgnoreCase))
                    break;
                variant = null;
            }
            if (variant == null)
                return bomList;

            //main project BOM
            var bomProject = GetProjectBom(projectID);

            //components variations
            var bomVariant = new List<Component>();
            // Each variation is matched to a project BOM component by id; variations with no
            // matching component are skipped.
            for (var i = 0; i < variant.DM_VariationCount(); i++)
            {
                var variation = variant.DM_Variations(i);

                var componentVariationId = variation.DM_UniqueId();
                //bug in Altium reports an extra \ at the start of the platform_specific value but not the ordinary one
                if(componentVariationId.StartsWith("\\"))
                    componentVariationId = componentVariationId.Remove(0, 1);

                //if the variation type is platform append @variantName for a search
                if (variation.DM_VariationKind() == TVariationKind.eVariationKind_PlatformSpecific)
                    componentVariationId = $"{componentVariationId}@{variantID}";

                // Example: a platform-specific variation id \U123 with variantID V1 becomes
                // U123@V1. The match then needs a project component whose ComponentId is exactly
                // U123@V1, compared case-sensitively.
                var component = bomProject.Find(projectComponent => componentVariationId.Equals(projectComponent.ComponentId));
                if (component == null)
                    continue;
                // The variation kind is stored on the component under the variant id so the second
                // loop can read it back; bomProject holds the same objects, so this entry also
                // stays on the returned components.
                component.IntegrationContext[variantID] = variation.DM_VariationKind();
                bomVariant.Add(component);
            }

            //no variations - the variant BOM is the project BOM
            if (bomVariant.Count == 0)
                return bomProject;

            //exclude shared components and mark figure components with variant specific items
            bomList = bomProject;

            // bomList is the same list object as bomProject, so these removals act on the project
            // BOM built above. Only the platform-specific and not-fitted kinds change it.
            foreach (var variantComponent in bomVariant)
            {
                //Physical Designator
                string refDes;
                // A missing REF_DES_PHYSICAL leaves refDes null, which skips the platform-specific
                // removal.
                variantComponent.CadProperties.TryGetValue("REF_DES_PHYSICAL", out refDes);

                var variationKind = (TVariationKind) variantComponent.IntegrationContext[variantID];
                // Platform-specific: every other component with the same physical designator is
                // dropped and the variant's own entry is kept. For example, with U1@V1 and U1 both
                // on designator U1, only U1@V1 stays.
                if (variationKind == TVariationKind.eVariationKind_PlatformSpecific)
                {
                    //navigate for shared versions and exclude them
                    if (!string.IsNullOrWhiteSpace(refDes))
                        bomList.RemoveAll(anotherVariant => !anotherVariant.ComponentId.Equals(variantComponent.ComponentId)
                        && anotherVariant.CadProperties["REF_DES_PHYSICAL"].Equals(refDes));
                }
                //not shared - remove all the parts with the same RefDes from the bomList
                else if (variationKind == TVariationKind.eVariationKind_NotFitted)
                {
                    // Not fitted: every component with this designator is removed, including the
                    // variation's own component.
                    bomList.RemoveAll(anotherVariant => anotherVariant.CadProperties["REF_DES_PHYSICAL"].Equals(refDes));
                }
            }
            return bomList;
        }

        #endregion
        //-----------------------------------------------------------------//
        #region Generate outputs
        /// <summary>
        /// Publishes the schematic print of the project as PDF by a workspace manager command
        /// </summary>
        /// <param name="projectId"></param>
        /// <param name="output"></param>
        /// <returns></returns>
        public string GenerateOutputAltiumWay1(string projectId, Output output)
        {
            var generatedFile = "";
            var outputPath = output?.OutputFolder;
            // A missing output or a blank OutputFolder is rejected before the workspace is
            // touched.
            if (output == null || string.IsNullOrWhiteSpace(outputPath))
                throw new ArgumentNullException("GenerateOutput. Output is null or path not defined");

            if (!Directory.Exists(outputPath))
               Directory.CreateDirectory(outputPath);
            
            //get the project
            var workspace = DXP.GlobalVars.DXPWorkSpace;
            var client = DXP.GlobalVars.Client;
            var prj = (IProject)DXP.IDXPWorkSpaceHelper.DM_GetProjectFromPath(workspace, projectId);
            if (prj.DM_NeedsCompile())
                prj.DM_Compile();

            // Only the type Project Pdf publishes anything, through the Schematic Print output
            // written to the folder; any other type returns an empty string.
            if (output.Type.EqualsWith("Project Pdf"))
            {
                DXP.Utils.RunCommand("WorkspaceManager:Print", $"ObjectKind=OutputParameters|Action=PublishToPDF|OutputName=Schematic Print|DisableDialog=True|PromptOverwrite=FALSE|OpenOutput=FALSE|OutputFilePath={outputPath}");
                // The value returned is the output folder, not the path of the PDF written into
                // it.
                generatedFile = outputPath;
            }
            return generatedFile;
        }

        /// <summary>
        /// The method replicates the way Altium generates outputs
        /// 1. load document file for the output and get it state (outputmedium)
        /// 2. execute wsm command to execute the generation for the specified medium
        /// </summary>
        /// <param name="projectId"></param>
        /// <param name="output"></param>
        /// <returns></returns>
        public string GenerateOutputAltiumWay(string projectId, Output output)
        {
            var generatedFile = "";
            var outputPath = output?.OutputFolder;
            if (output == null || string.IsNullOrWhiteSpace(outputPath))
                throw new ArgumentNullException("GenerateOutput. Output is null or path not defined");

            if (!Directory.Exists(outputPath))
                Directory.CreateDirectory(outputPath);

            //get the project
            var workspace = DXP.GlobalVars.DXPWorkSpace;
            var client = DXP.GlobalVars.Client;
            var prj = (IProject)DXP.IDXPWorkSpaceHelper.DM_GetProjectFromPath(workspace, projectId);
            if (prj.DM_NeedsCompile())
                prj.DM_Compile();

            //navigate thro project docs and open outputjobs
            for (var i = 0; i < prj.DM_LogicalDocumentCount(); i++)
            {
                var doc = prj.DM_LogicalDocuments(i);
                // Only logical documents of kind OUTPUTJOB are processed; each one is opened as a
                // server document, and all of its output mediums are run.
                if (doc == null || !doc.DM_DocumentKind().EqualsWith("OUTPUTJOB"))
                    continue;

                var outputJobPath = doc.DM_FullPath();

                // server document is needed to generate the output
                var serverDocument = DXP.IClientHelper.OpenDocument(client, "OUTPUTJOB", outputJobPath);
                if (serverDocument == null)
                    continue;

                client.ShowDocument(serverDocument); //this line forcing to open the document but the client window is not activated
                var outputJobDocument = (IWSM_OutputJobDocument)serverDocument;
                for (var j = 0; j < outputJobDocument.GetState_OutputMediumCount(); j++)
                {
                    // The medium's type string picks the command: PDF publishes to PDF, Generate
                    // Files runs GenerateReport and Multimedia publishes multimedia. Any other
                    // type is skipped, and the medium is named in the command parameters.
                    var outputMedium = outputJobDocument.GetState_OutputMedium(j);

                    //choose correct command
                    if (outputMedium.GetState_TypeString().EqualsWith("PDF"))
                    {
                        var command = "WorkspaceManager:Print";
                        var parameters = $"Action=PublishToPDF|DisableDialog=True|ObjectKind=OutputBatch|OutputMedium={outputMedium.GetState_Name()}|PromptOverwrite=FALSE|OpenOutput=FALSE";
                        DXP.Utils.RunCommand(command, parameters);
                    }
                    else if (outputMedium.GetState_TypeString().EqualsWith("Generate Files"))
                    {
                        var command = "WorkspaceManager:GenerateReport";
                        var parameters = $"Action=Run|ObjectKind=OutputBatch|OutputMedium={outputMedium.GetState_Name()}|PromptOverwrite=FALSE|OpenOutput=FALSE";
                        DXP.Utils.RunCommand(command, parameters);
                    }
                    else if (outputMedium.GetState_TypeString().EqualsWith("Multimedia"))
                    {
                        var command = "WorkspaceManager:Print";
                        var parameters = $"Action=PublishMultimedia|DisableDialog=True|ObjectKind=OutputBatch|OutputMedium={outputMedium.GetState_Name()}|PromptOverwrite=FALSE|OpenOutput=FALSE";
                        DXP.Utils.RunCommand(command, parameters);
                    }
                }
            }
            // Returns the empty string it started with; generated files land wherever each medium
            // is set to write.
            return generatedFile;
        }


        /// <summary>
        /// Use IOutputer to replicate outputs generation
        /// </summary>
        /// <param name="projectId"></param>
        /// <param name="output"></param>
        /// <returns></returns>
        public string GenerateOutput(string projectId, Output output)
        {
            string sourceOutputFile = "";
            var outputPath = output?.OutputFolder;

            if (output == null || string.IsNullOrWhiteSpace(outputPath))
                throw new ArgumentNullException("GenerateOutput. Output is null or path not defined");

            // The folder is created only for outputs generated here. A new Output starts with
            // ManualGeneration true, so unless that flag is cleared, the call returns OutputFolder
            // as is, even if it does not exist.
            if (!Directory.Exists(outputPath) && !output.ManualGeneration)
                Directory.CreateDirectory(outputPath);

            //manually generated outputs are taken from the output folder
            if(output.ManualGeneration)
                return outputPath;

            //idmproject inerits pcb project where we can find an outputer
            var prj = (IProject)DXP.IDXPWorkSpaceHelper.DM_GetProjectFromPath(DXP.GlobalVars.DXPWorkSpace, projectId);

            // The outputer is looked up by output.Type, not by OutputerName.
            var outputer = prj.DM_Outputers(output.Type);
            if(outputer == null)
                throw new ArgumentNullException($"GenerateOutput. Outputer not found by name {output.Type}");

            // Only the first true flag runs, in the order files, report, netlist. The files branch
            // returns the folder, while the report branches return whatever path
            // DM_Generate_Report writes into sourceOutputFile.
            if (output.CanGenerateFiles)
            {
                outputer.DM_Generate_OutputFilesTo(outputPath);
                sourceOutputFile = outputPath;
            }
            else if (output.CanGenerateReport)
            {
                string errors = "";
                outputer.DM_Generate_Report(ref sourceOutputFile, ref errors);
            }
            else if (output.CanGenerateNetlist)
            {
                string warnings = "";
                outputer.DM_Generate_Report(ref sourceOutputFile, ref warnings);
            }
            else
            {
                //if generation method is not defined then the output file is already exist, just get it by path
                //the output is supposed to be generated in the same folder as project
                var projectFileName = Path.GetFileNameWithoutExtension(prj.DM_ProjectFileName());
                var outputType = output.Type;
                // Project PDF is compared exactly, case included. If DM_ProjectFileName gives
                // Board.PrjPcb, the expected file is [Board.PrjPcb] Board.PDF in the project's
                // output path.
                if (outputType == "Project PDF")
                    sourceOutputFile = Path.Combine(prj.DM_GetOutputPath(),
                        $"[{prj.DM_ProjectFileName()}] {projectFileName}.PDF");
                else
                    sourceOutputFile = outputPath;

                // Any other type expects outputPath itself to be an existing file; a folder path
                // fails File.Exists and throws.
                if (!File.Exists(sourceOutputFile))
                    throw new ArgumentNullException($"GenerateOutput. Pregenerated output not found in '{sourceOutputFile}'");
            }
            return sourceOutputFile;
        }

        public List<Output> GenerateOutputs(string projectId, List<Output> outputList)
        {
            //get project
            var prj = DXP.IDXPWorkSpaceHelper.DM_GetProjectFromPath(DXP.GlobalVars.DXPWorkSpace, projectId) as IProject;
            // Unlike the read methods, an unknown project here throws before anything is compiled
            // or saved.
            if (prj == null)
                throw new IntegrationException(string.Format("Project {0} does not exist", projectId));
            //sync schematic with pcb
            if (prj.DM_NeedsCompile())
                prj.DM_Compile();

            //save the project and all the files
            SaveActiveProject();
            //result list to send back
            var generatedFileList = new List<Output>();

            // Outputs are handled in list order; an exception from GenerateOutput is not caught,
            // so it ends the loop and no list is returned.
            foreach (var output in outputList)
            {
                var requireCompile = output.RequireCompile;
                //generating souce output and put it in to the pool of files
                var sourceOutputFile = GenerateOutput(projectId, output);
                //Do we need to archive the output files in the single zip.
                try
                {
                    // With RequireArchiving set, the output folder is zipped to CadPath. The
                    // output then goes into the result only when no file exists at CadPath, or
                    // when zipping raised DirectoryNotFoundException.
                    if (output.RequireArchiving)
                        ZipHelper.ZipDirectory(output.OutputFolder, output.CadPath, false);
                    if (!File.Exists(output.CadPath))
                        generatedFileList.Add(output);
                }
                catch (DirectoryNotFoundException ex)
                {
                    //outputs has no default directories.
                    generatedFileList.Add(output);
                }
            }
            return generatedFileList;
        }
        #endregion

        //-----------------------------------------------------------------//
        #region Get Outputs

        public List<Output> GetOutputs(string projectID)
        {
            var outputs = new List<Output>();
            var prj = DXP.IDXPWorkSpaceHelper.DM_GetProjectFromPath(DXP.GlobalVars.DXPWorkSpace, projectID) as IProject;
            if (prj == null)
                return outputs;

            var outputNames = GetConfiguredOutputs(prj);
            foreach (var outputName in outputNames)
            {
                // Each configured name is resolved through Outputs.GetOutput and copied with the
                // copy constructor, so setting Project changes the new instance and not the object
                // GetOutput returned.
                var outputFromTemplate = new Output(Outputs.GetOutput(outputName));
                outputFromTemplate.Project = PCBObjectsConverter.ConvertToProject(prj);
                outputs.Add(outputFromTemplate);
            }
            return outputs;
        }

        private string[] GetConfiguredOutputs(IProject pcbProject)
        {
            return new string[0];
        }
        #endregion
    }
}
