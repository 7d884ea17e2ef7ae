/*
 * Implements the ICAD operations by packing each request into an XPlm document with
 * CUtilities.InitConnectorMethodCall and sending it through CGlobal.InvokeCAD. The returned
 * structures are converted into Output or Component objects. GetProjectFiles prepares a project
 * archive: it applies configuration rules and picks a temporary CAD folder. Then, when
 * configuration enables them, it collects the allowed outputs with their file paths and builds the
 * BOM headers. Public methods pass failures to CUtilities.errorhandler and return null where they
 * have a result.
 */
namespace DortaNia
{
    using System;
    using System.Collections.Generic;
    using System.IO;

    using SolidworksPCBCommon;
    using SolidworksPCBCommon.Configs;
    using SolidworksPCBCommon.Interfaces;
    using SolidworksPCBCommon.Rules;

    using SolmeTro;
    using CalroTec;

    using GarleVo;
    using GarleVo.SWPCB;
    using GarleVo.SWPCB.BOM;
    using GarleVo.FenraTra;

    public class CSolidWorksPCBConnector : ICAD
    {
        /// <summary>
        /// Gates WriteLogMessage; nothing is logged unless this is true.
        /// </summary>
        bool m_Logging;

        IXPlmUtilities iUtil;

        public CSolidWorksPCBConnector()
        {
            // The XML configuration files are read once, when the connector is created.
            this.iUtil = new CXPlmUtilitiesClass();
            this.iUtil.ReadXmlConfigurationFiles();
        }

        public IXPlmDocument GetActiveProject()
        {
            try
            {
                this.WriteLogMessage(100, "--> GetActiveProject");

                IXPlmDocument resultingDocument =
                    CGlobal.InvokeCAD(CUtilities.InitConnectorMethodCall("GetActiveProject"));
                this.WriteLogMessage(100, "<-- GetActiveProject");

                return resultingDocument;
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
                return null;
            }
        }

        public IXPlmDocument OpenProject(string projectLocation, bool resetProjectVaultGUID = false)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(projectLocation))
                {
                    // Blank or whitespace-only locations stop here before any connector call; the
                    // catch below then returns null.
                    throw new ArgumentNullException("OpenProject failed. Project location is not defined.");
                }

                this.WriteLogMessage(100, "--> Open Project for location " + projectLocation);

                // The reset flag travels as bool.ToString(), that is "True" or "False".
                return CGlobal.InvokeCAD(CUtilities.InitConnectorMethodCall(
                                             "OpenProject", "ProjectFilePath", projectLocation, "ProjectResetGUID", resetProjectVaultGUID.ToString()));
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
                return null;
            }
        }

        public IXPlmDocument BackupProject(string projectFilePath, string zipPath)
        {
            try
            {
                this.WriteLogMessage(100, "--> BackupProject " + projectFilePath);
                var result = CGlobal.InvokeCAD(
                    CUtilities.InitConnectorMethodCall("BackupProject", "ProjectFilePath", projectFilePath, "TargetPath", zipPath));
                this.WriteLogMessage(100, "<-- BackupProject");
                return result;
            }
            catch (Exception ex)
            {
                CUtilities.errorhandler(ex);
                return null;
            }
        }

        public List<Output> GenerateOutputs(string projectFilePath, List<Output> outputsForGeneration)
        {
            try
            {
                this.WriteLogMessage(100, "--> GenerateOutputs " + outputsForGeneration.ListToString(","));

                var connectorCallDocument = CUtilities.InitConnectorMethodCall(
                    "GenerateOutputs", "ProjectFilePath", projectFilePath);

                // Each requested output is appended as a structure to the call document's
                // structure collection.
                foreach (Output outputConfig in outputsForGeneration)
                {
                    connectorCallDocument.ParameterList.StructureCollection.Add(
                        XplmObjectsConverter.ConvertOutput(outputConfig));
                }

                var responseDocument = CGlobal.InvokeCAD(connectorCallDocument);

                var resultOutputs = new List<Output>();

                // Each structure in the response is turned back into one Output, so the result
                // list follows the response order.
                foreach (IStructure returnedResult in (IStructureCollection)responseDocument.ParameterList
                              .StructureCollection)
                {
                    Output output = XplmObjectsConverter.ConvertToOutput(returnedResult);
                    resultOutputs.Add(output);
                }

                this.WriteLogMessage(100, "--> GenerateOutputs");
                return resultOutputs;
            }
            catch (IntegrationException ex)
            {
                // Connector errors are logged and shown to the user as an outputs error, while
                // other exceptions take the general error handler; both paths return null.
                CUtilities.log(INFORMATIONLEVEL.ERROR, ex);
                CGlobal.UiProvider.ShowError("Outputs Error : " + ex.Message + " ");
                return null;
            }
            catch (Exception ex)
            {
                CUtilities.errorhandler(ex);
                return null;
            }
        }

        public List<Component> GetVariantBom(string projectFilePath, string variantId)
        {
            try
            {
                this.WriteLogMessage(100, "--> GetVariantBom");

                // A null response fails on ParameterList and ends in the catch, so the caller gets
                // null.
                IStructureCollection collection = CGlobal.InvokeCAD(CUtilities.InitConnectorMethodCall(
                            "GetVariantBom", "ProjectFilePath", projectFilePath, "Variant", variantId))
                    .ParameterList.StructureCollection;

                List<Component> retList = new List<Component>();
                // One Component is added per returned structure, in response order; an empty
                // collection gives an empty list.
                foreach (IStructure compStr in collection)
                {
                    retList.Add(XplmObjectsConverter.ConvertToComponent(compStr));
                }

                this.WriteLogMessage(100, "<-- GetVariantBom");

                return retList;
            }
            catch (Exception ex)
            {
                CUtilities.errorhandler(ex);
                return null;
            }
        }

        public List<Component> GetProjectBom(string projectFilePath)
        {
            try
            {
                this.WriteLogMessage(100, "--> GetProjectBom");

                IStructureCollection collection = CGlobal.InvokeCAD(CUtilities.InitConnectorMethodCall(
                            "GetProjectBom", "ProjectFilePath", projectFilePath))
                    .ParameterList.StructureCollection;

                List<Component> retList = new List<Component>();
                // Same flow as GetVariantBom, but the call carries only the project path.
                foreach (IStructure compStr in collection)
                {
                    retList.Add(XplmObjectsConverter.ConvertToComponent(compStr));
                }

                this.WriteLogMessage(100, "<-- GetProjectBom");

                return retList;
            }
            catch (Exception ex)
            {
                CUtilities.errorhandler(ex);
                return null;
            }
        }

        public void GetProjectFiles(ProjectArchive projectArchive)
        {
            try
            {
                this.WriteLogMessage(100, "--> GetProjectFiles");

                Project project = projectArchive.Project;

                IntegrationLogic.SetObjectConfigRules(projectArchive);
                IntegrationLogic.SetObjectConfigRules(project);

                // Calculate TMP CAD path
                // we need to write project documents into own directory to avoid confusion with files from different projects with identical names
                var cadFileName = projectArchive.CalculatePlmFileName();
                // Example: a calculated name "P100" gives <temp path>\P100 as the archive's
                // CadPath.
                var projectDocDirectory = Path.Combine(Path.GetTempPath(), cadFileName);

                projectArchive.CadPath = projectDocDirectory;

                // A throwaway Output only serves to read the configured DoExport flag for outputs;
                // it is not added to the project.
                BaseIntegrationObject outputConfigs = new Output();
                IntegrationLogic.SetObjectConfigRules(outputConfigs);
                if (outputConfigs.GetConfigRules().DoExport)
                {
                    GetOutputs(project);
                }

                // The board gets a back reference to the project before its own rules are applied.
                project.PcbBoard = new PcbBoard {
                    Project = project
                };
                IntegrationLogic.SetObjectConfigRules(project.PcbBoard);

                // Two probe headers, one variant-specific and one project-wide, read each kind's
                // DoExport flag; they are not the headers stored on the project.
                BomHeader bomHeaderByVariant = new BomHeader();
                bomHeaderByVariant.IsVariantSpecific = true;
                IntegrationLogic.SetObjectConfigRules(bomHeaderByVariant);

                BomHeader bomHeaderProjectGlobal = new BomHeader { IsVariantSpecific = false };
                IntegrationLogic.SetObjectConfigRules(bomHeaderProjectGlobal);

                bool exportVariantBom = bomHeaderByVariant.GetConfigRules().DoExport;
                bool exportProjectBom = bomHeaderProjectGlobal.GetConfigRules().DoExport;

                // BOM headers are built only when at least one kind is enabled; otherwise
                // project.BomHeaders is left untouched.
                if (exportVariantBom || exportProjectBom)
                {
                    GetBomHeaders(project, exportVariantBom, exportProjectBom);
                }

                this.WriteLogMessage(100, "<-- GetProjectFiles");
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
            }
        }

        public void SetProperties(BaseIntegrationObject integrationObject, List<PropertyMappingRule> propertyValues)
        {
            try
            {
                this.WriteLogMessage(100, "--> SetProperties");
                // Only projects are handled; any other object type just logs entry and exit
                // without a connector call.
                if (integrationObject is Project)
                {
                    Project project = (Project)integrationObject;
                    IXPlmDocument xPlmDocument = CUtilities.InitConnectorMethodCall(
                        "SetProjectProperties", "ProjectFilePath", project.Location);

                    IStructure structure = new CStructureClass();
                    structure.Name = "CadProperties";
                    structure.FieldCollection = new CFieldCollectionClass();

                    foreach (PropertyMappingRule map in propertyValues)
                    {
                        // Each rule becomes one field named by Target, with Source as its value,
                        // in a structure named CadProperties.
                        structure.FieldCollection.AddField(map.Target, map.Source);
                    }

                    xPlmDocument.ParameterList.StructureCollection.Add(structure);
                    // The response document is discarded; failures surface only as exceptions.
                    CGlobal.InvokeCAD(xPlmDocument);
                }

                this.WriteLogMessage(100, "<-- SetProperties");
            }
            catch (Exception ex)
            {
                CUtilities.errorhandler(ex);
            }
        }

        static void GetBomHeaders(Project project, bool exportVariantBom, bool exportProjectBom)
        {
            List<BomHeader> bomHeaderList = new List<BomHeader>();

            // Variant headers come first, then the project-wide one. Example: three variants with
            // both kinds enabled give four headers, three variant-specific and then one global.
            if (exportVariantBom)
            {
                bomHeaderList.AddRange(new BomHeaderByVariantStrategy(project).GetBomHeaders());
            }

            if (exportProjectBom)
            {
                bomHeaderList.AddRange(new BomHeaderProjectGlobalStrategy(project).GetBomHeaders());
            }

            project.BomHeaders = bomHeaderList;

            // Rules are applied to each final header, which already has its variant flag and
            // variant set. Each header also gets the project and an accept-all component filter.
            foreach (BomHeader bomHeader in bomHeaderList)
            {
                IntegrationLogic.SetObjectConfigRules(bomHeader);
                bomHeader.Project = project;
                bomHeader.BomFiltrationStrategy = new BomFiltrationAcceptAllStrategy();
            }
        }

        static void GetOutputs(Project project)
        {
            // AllowedOutputs is a comma-separated list of output names; for example "Gerber,Drill"
            // gives two names, looked up in turn.
            var selectedOutputs = SWPDMConfigManager.SwpcbConfig().Outputs.AllowedOutputs;

            List<string> outputList = selectedOutputs.StringToList(",");

            if (outputList != null)
            {
                foreach (string plmOutputName in outputList)
                {
                    Output pattern = Outputs.GetOutputByName(plmOutputName);

                    // Unknown names warn the user and are skipped; the remaining names are still
                    // processed.
                    if (pattern == null)
                    {
                        CGlobal.UiProvider.ShowWarn("Not known output configured for extraction: " + plmOutputName);
                        continue;
                    }

                    // A new Output is built from the pattern, and only this instance is tied to
                    // the project.
                    Output projectOutput = new Output(pattern);
                    if (projectOutput != null)
                    {
                        projectOutput.Project = project;
                        ProcessOutput(project, projectOutput);
                    }
                }
            }
        }

        static void ProcessOutput(Project project, Output projectOutput)
        {
            projectOutput.Project = project;
            IntegrationLogic.SetObjectConfigRules(projectOutput);

            // Determine file name and path
            string outputFolder;
            string tmpOutputLocation = "";
            string defaultProjectPdfNamingRule = "[{PROJECT.Name}] {PROJECT.DisplayName}.PDF";
            // With no configured rule, the name defaults to the display name, an underscore, the
            // outputer name and the extension.
            string plmNamingRule = projectOutput.GetConfigRules().PlmNamingRule;

            if (plmNamingRule.IsEmpty())
            {
                plmNamingRule = "{PROJECT.DisplayName}_{OUTPUT.OutputerName}." + projectOutput.Extension;
            }

            // Project Pdf outputs ignore any configured naming rule, use the fixed PDF rule and go
            // straight into the project's output path; tmpOutputLocation stays empty for them.
            if (projectOutput.Type == "Project Pdf")
            {
                // for pdf project generation;
                // there is no additional folder created inside the outputprojectfolder
                outputFolder = project.OutputPath;

                plmNamingRule = defaultProjectPdfNamingRule;
            }
            else
            {
                tmpOutputLocation =
                    Path.Combine(GlobalConst.GET_TMP_FILES_FOLDER(), projectOutput.OutputerName);
                // Deletes any existing per-outputer temp folder, with all its contents, before
                // use.
                if (Directory.Exists(tmpOutputLocation))
                {
                    Directory.Delete(tmpOutputLocation, true);
                }

                // Example: OutputPath C:\Out and outputer Gerber give outputFolder C:\Out\Gerber.
                outputFolder = Path.Combine(project.OutputPath, projectOutput.OutputerName);
            }

            // The naming rule is evaluated against the output, and the result is then made into a
            // valid file name.
            string cadFileName = RuleEvaluator.EvaluateRule(projectOutput, plmNamingRule).MakeValidFileName();

            // Outputs that need archiving are placed in the temp folder; the others go directly
            // into the output folder.
            if (projectOutput.RequireArchiving)
            {
                projectOutput.CadPath = Path.Combine(tmpOutputLocation, cadFileName);
            }
            else
            {
                projectOutput.CadPath = Path.Combine(outputFolder, cadFileName);
            }

            // set final Output
            projectOutput.OutputFolder = outputFolder;
            projectOutput.CadFileName = cadFileName;

            // The finished output is appended to the project's outputs, giving one entry per
            // allowed, known name.
            project.Outputs.Add(projectOutput);
        }

        public void WriteLogMessage(int logLevel, string msg)
        {
            try
            {
                // Logs only when logging is on and the level is at most 100; every call in this
                // class passes 100.
                if (this.m_Logging && 100 >= logLevel)
                {
                    CUtilities.log(logLevel, msg);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
