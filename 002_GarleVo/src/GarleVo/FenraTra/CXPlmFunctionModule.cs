/*
 * Holds the operations that CGarleVo selects by name, each taking the request document and
 * returning a new response document. Each operation reads its parameters as named fields through
 * XplmObjectsConverter.GetFieldValue, hands them to a single shared CSwPCB instance, and converts
 * the results back with XplmObjectsConverter. Single values go back as fields in the response's
 * FieldCollection, and lists go back as one structure per item in a freshly created
 * CStructureCollection. GenerateOutputs and SetProjectProperties also read structures from the
 * request's own StructureCollection, where the 'XPlmHeader' structure sits beside the data.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using CalroTec;
using GarleVo.SWPCB;
using GarleVo.SWPCB.Interfaces;

namespace GarleVo.FenraTra
{
	[ComVisible(false)]
	public class CXPlmFunctionModule
	{
        /// <summary>
        /// Created once per module and used by every operation, so any state the implementation
        /// keeps carries over between calls on the same module.
        /// </summary>
        private ISwPCB _SwPcbImpl = new CSwPCB();

        public IXPlmDocument GetActiveProject(IXPlmDocument pInput)
        {
            Project project = _SwPcbImpl.GetActiveProject();
            return XplmObjectsConverter.ConvertProject(project);
        }

        public IXPlmDocument GetProjectFiles(IXPlmDocument pInput)
        {
            string projectDirectory = XplmObjectsConverter.GetFieldValue(pInput, "ProjectDirectory", true);
            IXPlmDocument fenratraDoc = new CXPlmDocument();
            fenratraDoc.ParameterList = new CParameterList();
            List<ProjectFile> projectFiles = _SwPcbImpl.GetProjectFiles(projectDirectory);
            foreach (var pFile in projectFiles)
            {
                // Every file adds another field with the same name 'ModelFullName', in the order
                // returned; an empty file list yields a document with no fields.
                fenratraDoc.ParameterList.FieldCollection.AddField("ModelFullName", pFile.PlmPath);
            }
            return fenratraDoc;
        }

        public IXPlmDocument GetProjectByPath(IXPlmDocument pInput)
        {
            string fileName = XplmObjectsConverter.GetFieldValue(pInput, "ProjectFilePath", true);
            Project project = _SwPcbImpl.GetProjectByPath(fileName);
            return XplmObjectsConverter.ConvertProject(project);
        }

        public IXPlmDocument BackupProject(IXPlmDocument pInput)
        {
            string projectFilePath = XplmObjectsConverter.GetFieldValue(pInput, "ProjectFilePath", true);
            string targetPath = XplmObjectsConverter.GetFieldValue(pInput, "TargetPath", true);
            IXPlmDocument fenratraDoc = new CXPlmDocument();
            fenratraDoc.ParameterList = new CParameterList();
            string backupFilePath = _SwPcbImpl.BackupProject(projectFilePath, targetPath);

            // The path returned by BackupProject is passed back under the field name
            // 'ProjectArchive'.
            fenratraDoc.ParameterList.FieldCollection.AddField("ProjectArchive", backupFilePath);
            return fenratraDoc;
        }

        public IXPlmDocument GetOutputs(IXPlmDocument pInput)
        {
            string projectFilePath = XplmObjectsConverter.GetFieldValue(pInput, "ProjectFilePath", true);
            List<Output> outputs = _SwPcbImpl.GetOutputs(projectFilePath);
            IXPlmDocument fenratraDoc = new CXPlmDocument();
            fenratraDoc.ParameterList = new CParameterList();
            // The collection is created even for an empty list, so the caller gets an empty
            // collection rather than none.
            fenratraDoc.ParameterList.StructureCollection = new CStructureCollection();
            foreach (var output in outputs)
            {
                IStructure structure = XplmObjectsConverter.ConvertOutput(output);
                fenratraDoc.ParameterList.StructureCollection.Add(structure);
            }
            return fenratraDoc;
        }

        public IXPlmDocument GenerateOutput(IXPlmDocument pInput)
        {
            string outputerName = XplmObjectsConverter.GetFieldValue(pInput, "OutputerName", true);
            string projectFilePath = XplmObjectsConverter.GetFieldValue(pInput, "ProjectFilePath", true);
            string modelFullName = XplmObjectsConverter.GetFieldValue(pInput, "ModelFullName", true);
            // Variant and OutputFolderName are read with false as the third argument, unlike the
            // other three fields.
            string variant = XplmObjectsConverter.GetFieldValue(pInput, "Variant", false);

            var outputObj = new Output(outputerName);
            outputObj.Variant = variant;
            outputObj.CadPath = modelFullName;
            outputObj.OutputFolder = XplmObjectsConverter.GetFieldValue(pInput, "OutputFolderName", false);
            string archivePath = _SwPcbImpl.GenerateOutput(projectFilePath, outputObj);

            IXPlmDocument fenratraDoc = new CXPlmDocument();
            fenratraDoc.ParameterList = new CParameterList();
            // The archive path from GenerateOutput is returned under the name 'ModelFullName', the
            // same name GetProjectFiles uses for file paths.
            fenratraDoc.ParameterList.FieldCollection.AddField("ModelFullName", archivePath);
            return fenratraDoc;
        }

        public IXPlmDocument GenerateOutputs(IXPlmDocument pInput)
        {
            string projectFilePath = XplmObjectsConverter.GetFieldValue(pInput, "ProjectFilePath", true);

            // The outputs to generate come from the request's structures, which also hold the
            // 'XPlmHeader' structure read by CGarleVo.
            var stCollection = pInput.ParameterList.StructureCollection;
            if(stCollection == null)
            {
                throw new ArgumentNullException("GenerateOutputs. Outputs list is null");
            }
            // Capacity counts every structure, including a header that the loop skips.
            List<Output> outputs = new List<Output>(stCollection.Count);
            foreach (IStructure structure in stCollection)
            {
                // Exact, case-sensitive name match; only structures named exactly 'XPlmHeader' are
                // skipped, and all others are converted as outputs.
                if(structure.Name.Equals("XPlmHeader"))
                {
                    continue;
                }
                Output output = XplmObjectsConverter.ConvertToOutput(structure);
                outputs.Add(output);
            }
            // The response is built from the list returned here, not from the list sent, so the
            // results reflect what the implementation produced.
            List<Output> newOutputs = _SwPcbImpl.GenerateOutputs(projectFilePath, outputs);

            IXPlmDocument fenratraDoc = new CXPlmDocument();
            fenratraDoc.ParameterList = new CParameterList();
            fenratraDoc.ParameterList.StructureCollection = new CStructureCollection();
            foreach (Output newOutput in newOutputs)
            {
                fenratraDoc.ParameterList.StructureCollection.Add(XplmObjectsConverter.ConvertOutput(newOutput));
            }
            return fenratraDoc;
        }

        public IXPlmDocument OpenProject(IXPlmDocument pInput)
        {
            string projectFilePath = XplmObjectsConverter.GetFieldValue(pInput, "ProjectFilePath", true);
            bool resetGUID = false;
            // An unparsable or null value leaves resetGUID false; bool.TryParse accepts only
            // 'true' or 'false' in any letter case, so 'True' gives true but '1' or 'yes' gives
            // false.
            bool.TryParse(XplmObjectsConverter.GetFieldValue(pInput, "ProjectResetGUID", false), out resetGUID);
            
            Project project = _SwPcbImpl.OpenProject(projectFilePath, resetGUID);
            return XplmObjectsConverter.ConvertProject(project);
        }

        public IXPlmDocument GetVariants(IXPlmDocument pInput)
        {
            string projectFilePath = XplmObjectsConverter.GetFieldValue(pInput, "ProjectFilePath", true);
            List<Variant> variants = _SwPcbImpl.GetVariants(projectFilePath);
            IXPlmDocument fenratraDoc = new CXPlmDocument();
            fenratraDoc.ParameterList = new CParameterList();
            fenratraDoc.ParameterList.StructureCollection = new CStructureCollection();
            foreach (var variant in variants)
            {
                IStructure structure = XplmObjectsConverter.ConvertVariant(variant);
                fenratraDoc.ParameterList.StructureCollection.Add(structure);
            }
            return fenratraDoc;
        }

        public IXPlmDocument GetVariantBom(IXPlmDocument pInput)
        {
            string projectFilePath = XplmObjectsConverter.GetFieldValue(pInput, "ProjectFilePath", true);
            // Here the variant name is read with true as the third argument, whereas
            // GenerateOutput reads Variant with false.
            string variantName = XplmObjectsConverter.GetFieldValue(pInput, "Variant", true);
            List<Component> components = _SwPcbImpl.GetVariantBom(projectFilePath, variantName);
            IXPlmDocument fenratraDoc = new CXPlmDocument();
            CStructureCollection structureCollection = new CStructureCollection();
            fenratraDoc.ParameterList = new CParameterList();
            // The local reference points at the same collection now assigned to the document, so
            // components added below show up in the response.
            fenratraDoc.ParameterList.StructureCollection = structureCollection;
            foreach (var component in components)
            {
                structureCollection.Add(XplmObjectsConverter.ConvertComponent(component));
            }
            return fenratraDoc;
        }

        public IXPlmDocument GetProjectBom(IXPlmDocument pInput)
        {
            string projectFilePath = XplmObjectsConverter.GetFieldValue(pInput, "ProjectFilePath", true);
            List<Component> components = _SwPcbImpl.GetProjectBom(projectFilePath);
            IXPlmDocument fenratraDoc = new CXPlmDocument();
            CStructureCollection structureCollection = new CStructureCollection();
            fenratraDoc.ParameterList = new CParameterList();
            fenratraDoc.ParameterList.StructureCollection = structureCollection;
            foreach (var component in components)
            {
                structureCollection.Add(XplmObjectsConverter.ConvertComponent(component));
            }
            return fenratraDoc;
        }

        public IXPlmDocument SetProjectProperties(IXPlmDocument pInput)
        {
            string projectFilePath = XplmObjectsConverter.GetFieldValue(pInput, "ProjectFilePath", true);
            // The properties to set are the fields of the request structure named 'CadProperties'.
            var cadPropertiesStructure = pInput.ParameterList.StructureCollection.getItemByName("CadProperties");
            // Returning null here reaches the caller of CGarleVo.Invoke as a null result, unlike
            // the empty document returned after a successful update.
            if(cadPropertiesStructure == null || cadPropertiesStructure.FieldCollection == null || cadPropertiesStructure.FieldCollection.Count == 0)
            {
                //nothing to set
                return null;
            }
            Dictionary<string, string> properties = new Dictionary<string, string>();
            foreach (IField field in cadPropertiesStructure.FieldCollection)
            {
                // Indexer assignment rather than Add, so a repeated field name does not throw:
                // fields A=1 then A=2 leave A mapped to 2.
                properties[field.Name] = field.StringValue;
            }
            _SwPcbImpl.SetProjectProperties(projectFilePath, properties);
            return new CXPlmDocument();
        }
    }
}
