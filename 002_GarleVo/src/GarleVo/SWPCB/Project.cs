/*
 * Models a design project: its identity and paths, its variants, BOM headers and outputs, an
 * optional board, and a metadata store kept in metadata.xml beside the project file. The
 * constructor registers the project in its rule context as both project and folder. GetFieldValue
 * answers rule fields from PlmProperties in folder context and from CadProperties otherwise.
 * GetProjectFilesList gathers the outputs, BOM headers and board that ProjectArchive lists
 * together.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using SolidworksPCBCommon;
using SolidworksPCBCommon.Rules;
using SolidworksPCBCommon.Helpers;
using GarleVo.SWPCB.BOM;

namespace GarleVo.SWPCB
{
    [ComVisible(false)]
    public class Project : BaseIntegrationObject
    {
        private string _id;
        private string _name;
        private string _location;
        private string _outputPath;
        private bool _readonly = false;
        private PcbBoard _pcbBoard = null;
        public Dictionary<string, string> Properties = new Dictionary<string, string>();
        public List<Variant> Variants = new List<Variant>();
        public List<BomHeader> BomHeaders = new List<BomHeader>();
        public List<Output> Outputs = new List<Output>();
        private Metadata _metadata = new Metadata();
        
        public Project()
        {
            // Both entries point at this same object; GetFieldValue tells the two roles apart by
            // the context string.
            GetRuleContext().Add(RuleEvaluator.RULE_PROJECT, this);
            GetRuleContext().Add(RuleEvaluator.RULE_FOLDER, this);
        }

        public string Id
        {
            get
            {
                return _id;
            }
            set
            {
                _id = value;
            }
        }

        public string Name
        {
            get
            {
                return _name;
            }
            set
            {
                _name = value;
            }
        }

        public string DisplayName
        {
            get
            {
                // Strips only the last extension, so Board.prj gives Board; a null Name gives
                // null.
                return Path.GetFileNameWithoutExtension(this.Name);
            }
        }

        public string Location
        {
            get
            {
                return _location;
            }
            set
            {
                _location = value;
            }
        }

        public string OutputPath
        {
            get
            {
                return _outputPath;
            }
            set
            {
                _outputPath = value;
            }
        }

        public string ProjectDir
        {
            get
            {
                // Empty rather than null when Location is blank.
                string projectDir = "";
                if (!String.IsNullOrWhiteSpace(Location))
                {
                    projectDir = Path.GetDirectoryName(Location);
                }

                return projectDir;
            }
        }

        private string GetMetadataFileName()
        {
            string projectDir = "";
            if (!String.IsNullOrWhiteSpace(Location))
            {
                projectDir = Path.GetDirectoryName(Location);
            }

            // With a blank Location this is just metadata.xml, which stays relative to the current
            // working directory.
            return Path.Combine(projectDir, "metadata.xml");
        }

        public void SaveMetadata()
        {
            _metadata.Save(GetMetadataFileName());
        }

        public void LoadMetadata()
        {
            // A missing file leaves the in-memory metadata as it was rather than clearing it.
            if (File.Exists(GetMetadataFileName()))
            {
                _metadata.Load(GetMetadataFileName());
            }
        }

        public void ClearMetadata()
        {
            string metadataFileName = GetMetadataFileName();
            if (File.Exists(metadataFileName))
            {
                // The file is deleted only if its read-only flag could be cleared; either way, the
                // in-memory metadata is emptied below.
                bool reset = FilesHelper.SetFileReadonlyFlag(metadataFileName, false);
                if (reset)
                {
                    File.Delete(metadataFileName);
                }
            }

            _metadata.Clear();
        }

        public string GetMetadataProperty(string sectionName, string propertyName)
        {
            if (String.IsNullOrWhiteSpace(sectionName) || String.IsNullOrWhiteSpace(propertyName))
            {
                return null;
            }

            return _metadata.GetValue(sectionName, propertyName);
        }

        public void SetMetadataProperty(string sectionName, string propertyName, string propertyValue)
        {
            if (String.IsNullOrWhiteSpace(sectionName) || String.IsNullOrWhiteSpace(propertyName))
            {
                return;
            }

            // A blank value is ignored, so this cannot clear an existing property; ClearMetadata
            // resets everything instead.
            if (String.IsNullOrWhiteSpace(propertyValue))
            {
                return;
            }

            _metadata.SetValue(sectionName, propertyName, propertyValue);
        }

        /// <summary>
        /// Returns a new list on each call, ordered as outputs, then BOM headers, then the board if
        /// present. ProjectArchive appends itself after these.
        /// </summary>
        public List<ProjectFile> GetProjectFilesList()
        {
            List<ProjectFile> files = new List<ProjectFile>();
            files.AddRange(Outputs);
            files.AddRange(BomHeaders);
            if (PcbBoard != null)
            {
                files.Add(PcbBoard);
            }

            return files;
        }

        public PcbBoard PcbBoard
        {
            get
            {
                return _pcbBoard;
            }
            set
            {
                _pcbBoard = value;
            }
        }

        public bool Readonly
        {
            get
            {
                return _readonly;
            }
            set
            {
                _readonly = value;
            }
        }

        /// <summary>
        /// Fields take the form Prefix:Name and are split into at most three parts. In folder
        /// context Variable:Rev reads PlmProperties[Rev], and in other contexts Property:Rev reads
        /// CadProperties[Rev]. A prefix that does not fit the context, or a missing key, leaves the
        /// base result.
        /// </summary>
        public override object GetFieldValue(string context, string field)
        {
            object retVal = base.GetFieldValue(context, field);

            string fieldValue = null;
            Dictionary<string, string> properties;
            string fieldPrefix = "";
            if (RuleEvaluator.RULE_FOLDER.Equals(context))
            {
                properties = this.PlmProperties;
                fieldPrefix = "Variable";
            }
            else
            {
                properties = this.CadProperties;
                fieldPrefix = "Property";
            }

            string[] fieldNameAndQualifier = field.Split(new char[] { ':' }, 3);
            if (fieldNameAndQualifier.Length > 1)
            {
                string fieldName = fieldNameAndQualifier[1];
                if (fieldPrefix.Equals(fieldNameAndQualifier[0])
                    && properties.TryGetValue(fieldName, out fieldValue))
                {
                    retVal = fieldValue;
                }
            }
            //handling, for project rules only, of fields unqualified with "Variable:"
            //field like '$ProjectSubPath$' or any other macro-like field is now handled here
            else if (RuleEvaluator.RULE_FOLDER.Equals(context))
            {
                // Only a field with no colon reaches here, and only in folder context; it is
                // looked up after being qualified with System. In other contexts an unqualified
                // field keeps the base value.
                string fieldQualified = RuleEvaluator.FormatVarWithQualifier("System", field);
                if (properties.TryGetValue(fieldQualified, out fieldValue))
                {
                    retVal = fieldValue;
                }                
            }

            return retVal;
        }
    }
}
