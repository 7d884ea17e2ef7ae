/*
 * Copies data from the EDP design-model interfaces into this program's own Project, ProjectFile,
 * Variant and Component objects. ConvertToProject fills in the location, name, output path, one
 * Variant per project variant and the project parameters, and ConvertToVariant reuses it.
 * ConvertPartToComponent writes a part's designators, kind and parameters into the component's
 * CadProperties. The other conversions return null for null input and otherwise build new objects;
 * ConvertPartToComponent instead fills the component passed in.
 */
using System;
using System.Runtime.InteropServices;
using EDP;
using SolidworksPCBCommon;

namespace GarleVo.SWPCB
{
    [ComVisible(false)]
    public static class PCBObjectsConverter
    {
        public static Project ConvertToProject(EDP.IProject pcbProject)
        {
            if (pcbProject == null)
            {
                return null;
            }

            Project manufProj = new Project();
            manufProj.Location = pcbProject.DM_ProjectFullPath();
            // The full project path doubles as the Id, so two projects at the same path get the
            // same Id.
            manufProj.Id = manufProj.Location;
            manufProj.Name = pcbProject.DM_ProjectFileName();
            manufProj.OutputPath = pcbProject.DM_GetOutputPath();

            // Each variant is named by its description, which becomes its Id and later feeds
            // BomHeader.MetadataId.
            for (int variantCount = pcbProject.DM_ProjectVariantCount(), j = 0; j < variantCount; j++)
            {
                // variant friendly name
                Variant variant = new Variant(pcbProject.DM_ProjectVariants(j).DM_Description(), manufProj);
                manufProj.Variants.Add(variant);
            }

            for (int j = 0; j < pcbProject.DM_ParameterCount(); j++)
            {
                EDP.IParameter editorParameter = pcbProject.DM_Parameters(j);
                // Parameter names are keys, so a later parameter with a repeated name overwrites
                // the earlier value.
                manufProj.CadProperties[editorParameter.DM_Name()] = editorParameter.DM_Value();
            }

            return manufProj;
        }

        public static ProjectFile ConvertToFile(EDP.IDocument pcbDocument)
        {
            if (pcbDocument == null)
            {
                return null;
            }

            ProjectFile manufFile = new ProjectFile();
            manufFile.PlmPath = pcbDocument.DM_FullPath();
            manufFile.CadFileName = pcbDocument.DM_FileName();
            manufFile.FileKind = pcbDocument.DM_DocumentKind();
            return manufFile;
        }
        public static Variant ConvertToVariant(EDP.IProjectVariant pcbVariant, EDP.IProject pcbProject)
        {
            if (pcbVariant == null || pcbProject == null)
            {
                return null;
            }
            
            // Builds a whole new Project, variants and parameters included, on each call, so
            // variants converted separately do not share a Project object.
            Project manufProject = ConvertToProject(pcbProject);
            return new Variant(pcbVariant.DM_Description(), manufProject);
        }

        public static void ConvertPartToComponent(Component component, EDP.IComponent part)
        {
            component.ComponentId = part.DM_UniqueId();
            if (part.DM_LogicalDesignator() != null)
            {
                component.CadProperties["REF_DES_LOGICAL"] = part.DM_LogicalDesignator();
            }
            if (part.DM_PhysicalDesignator() != null)
            {
                component.CadProperties["REF_DES_PHYSICAL"] = part.DM_PhysicalDesignator();
            }
            if (part.DM_UniqueId() != null)
            {
                component.CadProperties["UNIQUE_ID"] = part.DM_UniqueId();
            }
            EDP.TComponentKind compKind = part.DM_ComponentKind();
            string compKindStr = "";

            String compKindString = Enum.GetName(typeof(EDP.TComponentKind), compKind);
            // Keeps the text after the first underscore of the enum name, so Prefix_Kind gives
            // Kind. With no underscore, IndexOf returns -1 and the whole name is kept.
            compKindStr = compKindString.Substring(compKindString.IndexOf("_") + 1);

            component.CadProperties["ComponentType"] = compKindStr;
            // The DM_Parameters() method is allocated on the base class.
            for (int i = 0; i < part.DM_ParameterCount(); i++)
            {
                // Parameters are written last, so one whose name matches a key set above, such as
                // ComponentType, replaces that value.
                EDP.IParameter parameter = part.DM_Parameters(i);
                component.CadProperties[parameter.DM_Name()] = parameter.DM_Value();
            }
        }
    }
}
