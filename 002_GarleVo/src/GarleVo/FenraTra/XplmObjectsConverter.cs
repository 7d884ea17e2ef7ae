/*
 * Maps the PCB project model (projects, outputs, variants, components) to and from the PLM
 * document, structure and field objects, and reads or writes single named parameters on a
 * document. Each Convert method has a ConvertTo partner that reads back the field names it writes,
 * so a field name changed on one side must be changed on the other. A project becomes top-level
 * fields plus two optional named structures, one for variants and one for CAD properties. Outputs,
 * variants and components each become one structure named after their identifier.
 */
using System;
using System.Runtime.InteropServices;
using CalroTec;
using GarleVo.SWPCB;

namespace GarleVo.FenraTra
{
    [ComVisible(false)]
    public static class XplmObjectsConverter
    {
        /// <summary>
        /// A null project yields a null document rather than an empty one.
        /// </summary>
        public static IXPlmDocument ConvertProject(Project project)
        {
            if (project == null)
                return null;

            IXPlmDocument doc = new CXPlmDocument();
            doc.ParameterList = new CParameterList();
            doc.ParameterList.FieldCollection.AddField("ProjectDirectory", project.Location);
            doc.ParameterList.FieldCollection.AddField("ProjectFilePath", project.Name);
            doc.ParameterList.FieldCollection.AddField("ProjectOutputPath", project.OutputPath);
            doc.ParameterList.FieldCollection.AddField("ProjectReadonly", project.Readonly);
            doc.ParameterList.StructureCollection = new CStructureCollection();

            // Each variant is stored as a field keyed by its Id whose value is the Variant object
            // itself, which ConvertToProject reads back with a cast.
            IStructure structDataVariant = new CStructure
            {
                Name = "VariantName",
                FieldCollection = new CFieldCollection()
            };
            foreach (var variant in project.Variants)
            {
                structDataVariant.FieldCollection.AddField(variant.Id, variant);
            }
            // The variant and CAD property structures are attached only when they hold at least
            // one field, so a project without them produces no empty structures.
            if (structDataVariant.FieldCollection.Count > 0)
                doc.ParameterList.StructureCollection.Add(structDataVariant);

            IStructure structCadProperties = new CStructure
            {
                FieldCollection = new CFieldCollection(),
                Name = "CadProperties"
            };
            foreach (var dicEntry in project.CadProperties)
            {
                // Blank or whitespace keys are dropped, matching the same filter when reading
                // back.
                if (string.IsNullOrWhiteSpace(dicEntry.Key))
                    continue;
                structCadProperties.FieldCollection.AddField(dicEntry.Key, dicEntry.Value);
            }
            if (structCadProperties.FieldCollection.Count > 0)
                doc.ParameterList.StructureCollection.Add(structCadProperties);

            return doc;
        }

        /// <summary>
        /// Works as an extension method and tolerates a document without a parameter list for the
        /// scalar fields, which then stay null.
        /// </summary>
        public static Project ConvertToProject(this IXPlmDocument pInput)
        {
            var pProject = new Project();
            IFieldCollection pFieldCollection = pInput?.ParameterList?.FieldCollection;
            pProject.Location = pFieldCollection?.getItemByName2("ProjectDirectory");
            pProject.Name = pFieldCollection?.getItemByName2("ProjectFilePath");
            pProject.OutputPath = pFieldCollection?.getItemByName2("ProjectOutputPath");
            // Readonly is read through getItemByName and Value, not getItemByName2, and the stored
            // value is converted to bool (a missing field gives false).
            pProject.Readonly = Convert.ToBoolean(pFieldCollection?.getItemByName("ProjectReadonly")?.Value);
            if (pInput.ParameterList.StructureCollection != null)
            {
                IStructure structDataVariant = pInput.ParameterList.StructureCollection.getItemByName("VariantName");
                if (structDataVariant?.FieldCollection != null)
                {
                    // Fields whose value is not a Variant are skipped instead of failing the cast.
                    foreach (object value in structDataVariant.FieldCollection)
                    {
                        var pVariant = ((IField)value).Value as Variant;
                        if (pVariant == null)
                            continue;
                        pProject.Variants.Add(pVariant);
                    }
                }
                IStructure structCadProperties = pInput.ParameterList.StructureCollection.getItemByName("CadProperties");

                if (structCadProperties?.FieldCollection != null)
                {
                    foreach (IField field in structCadProperties.FieldCollection)
                    {
                        if (string.IsNullOrWhiteSpace(field.Name))
                            continue;
                        // Assigning by index means a later field with the same name overwrites an
                        // earlier one.
                        pProject.CadProperties[field.Name] = field.StringValue;
                    }
                }
            }

            return pProject;
        }

        /// <summary>
        /// The structure is named after OutputerName, which is also stored as a field so
        /// ConvertToOutput can read it from the fields.
        /// </summary>
        public static IStructure ConvertOutput(Output output)
        {
            CStructure structure = new CStructure();
            structure.FieldCollection = new CFieldCollection();
            structure.Name = output.OutputerName;
            var values = structure.FieldCollection;
            values.AddField("OutputerName", output.OutputerName);
            values.AddField("FileCadPath", output.CadPath);
            values.AddField("OutputUIName", output.UiName);
            values.AddField("OutputType", output.Type);
            values.AddField("OutputRequireArchive", output.RequireArchiving);
            values.AddField("OutputRequireCompile", output.RequireCompile);
            values.AddField("OutputFolderName", output.OutputFolder);
            values.AddField("OutputCanGenerateFiles", output.CanGenerateFiles);
            values.AddField("OutputCanGenerateNetlist", output.CanGenerateNetlist);
            values.AddField("OutputCanGenerateReport", output.CanGenerateReport);
            values.AddField("FileCadName", output.CadFileName);
            values.AddField("FileExtension", output.Extension);
            return structure;
        }

        /// <summary>
        /// Each of the five boolean fields must be present and hold text bool.Parse accepts ("True"
        /// or "False", any case); a missing field gives null and makes bool.Parse throw
        /// ArgumentNullException.
        /// </summary>
        public static Output ConvertToOutput(IStructure pInput)
        {
            return new Output
            {
                OutputerName = pInput.getFieldByName("OutputerName")?.StringValue,
                CadPath = pInput.getFieldByName("FileCadPath")?.StringValue,
                CadFileName = pInput.getFieldByName("FileCadName")?.StringValue,
                Extension = pInput.getFieldByName("FileExtension")?.StringValue,
                UiName = pInput.getFieldByName("OutputUIName")?.StringValue,
                Type = pInput.getFieldByName("OutputType")?.StringValue,
                OutputFolder = pInput.getFieldByName("OutputFolderName")?.StringValue,
                RequireArchiving = bool.Parse(pInput.getFieldByName("OutputRequireArchive")?.StringValue),
                RequireCompile = bool.Parse(pInput.getFieldByName("OutputRequireCompile")?.StringValue),
                CanGenerateFiles = bool.Parse(pInput.getFieldByName("OutputCanGenerateFiles")?.StringValue),
                CanGenerateNetlist = bool.Parse(pInput.getFieldByName("OutputCanGenerateNetlist")?.StringValue),
                CanGenerateReport = bool.Parse(pInput.getFieldByName("OutputCanGenerateReport")?.StringValue)
            };
        }

        /// <summary>
        /// The Id is kept twice, as the structure name and as the VariantDescription field;
        /// ConvertToVariant reads only the field.
        /// </summary>
        public static IStructure ConvertVariant(Variant variant)
        {
            CStructure structure = new CStructure();
            structure.FieldCollection = new CFieldCollection();
            structure.Name = variant.Id;
            structure.FieldCollection.AddField("VariantDescription", variant.Id);
            return structure;
        }

        public static Variant ConvertToVariant(IStructure pInput)
        {
            return new Variant()
            {
                Id = pInput.getFieldByName("VariantDescription")?.StringValue
            };
        }

        /// <summary>
        /// CAD properties become fields in dictionary order, followed by the quantity field.
        /// </summary>
        public static IStructure ConvertComponent(Component component)
        {
            IStructure structure = new CStructure();
            structure.Name = component.ComponentId;
            structure.FieldCollection = new CFieldCollection();
            var fieldCollection = structure.FieldCollection;
            foreach (var prop in component.CadProperties)
            {
                fieldCollection.AddField(prop.Key, prop.Value);
            }
            fieldCollection.AddField("QuantityInBom", component.QuantityInBom);
            return structure;
        }

        /// <summary>
        /// The component Id comes from the structure name, not from a field.
        /// </summary>
        public static Component ConvertToComponent(IStructure pInput)
        {
            var component = new Component {ComponentId = pInput.Name};
            // Every field is copied into CadProperties, including QuantityInBom, so a round trip
            // leaves that key in the dictionary as well as in the property.
            foreach (IField field in pInput.FieldCollection)
            {
                component.CadProperties[field.Name] = field.StringValue;
            }
            var quantityString = pInput.FieldCollection.getItemByName2("QuantityInBom");
            // A missing or blank quantity leaves QuantityInBom at its default of 0; any other text
            // must be an integer or int.Parse throws.
            if (!string.IsNullOrWhiteSpace(quantityString))
            {
                component.QuantityInBom = int.Parse(quantityString);
            }
            return component;
        }

        /// <summary>
        /// Three outcomes: null when the document is null, an empty string when the field is absent
        /// and not mandatory, and an exception when it is absent and mandatory.
        /// </summary>
        public static string GetFieldValue(IXPlmDocument pInput, string fieldName, bool mandatory = false)
        {
            if (pInput == null)
                return null;
            var parameter = pInput?.ParameterList?.getFieldFromFieldCollection(fieldName);
            if (parameter == null && mandatory)
            {
                throw new ArgumentNullException($"{fieldName} field is not defined in the parameters");
            }
            return parameter == null ? "" : parameter.StringValue;
        }

        /// <summary>
        /// Updates the field in place when it exists and appends it otherwise; the document must
        /// already have a parameter list with a field collection.
        /// </summary>
        public static void SetFieldValue(IXPlmDocument pInput, string fieldName, object fieldValue)
        {
            var parameter = pInput.ParameterList.FieldCollection.getItemByName(fieldName);
            if (parameter == null)
            {
                pInput.ParameterList.FieldCollection.AddField(fieldName, fieldValue);
            }
            else
            {
                parameter.Value = fieldValue;
            }
        }
    }
}
