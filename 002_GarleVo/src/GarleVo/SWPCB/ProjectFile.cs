/*
 * Base class for the files a project tracks, holding CAD and PLM names and paths, reservation
 * state, links and the properties used by naming rules. The constructor and the Project setter
 * keep the rule context pointing at this file and its project. CalculatePlmFileName and
 * CalculatePlmPath rely on that context when they evaluate the configured naming and subfolder
 * rules. Several getters derive a value when none was set: CadFileName from CadPath, Extension
 * from PlmFileName and MetadataId from CadFileName. GetFieldValue answers Variable: or Property:
 * fields from PlmProperties or CadProperties, depending on the context.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using SolidworksPCBCommon;
using SolidworksPCBCommon.Rules;
namespace GarleVo.SWPCB
{
    [ComVisible(false)]
    public class ProjectFile : BaseIntegrationObject
    {
        protected string _cadFileName;
        protected string _plmFileName;
        protected string _cadPath;
        protected string _fileKind;
        protected string _extension;

        /// <summary>
        /// to know, whether a file has to be uploaded or downloaded,
        /// get its status first from the evaluated RefreshReservationStatus rule
        /// </summary>
        protected bool _reservedInPlm;
        protected string _reservedByUser;
        protected Project _project;
        protected bool _isVirtual;
        protected string _metadataId;

        public List<PlmLink> CadLinks = new List<PlmLink>();
        public List<PlmLink> PlmLinks = new List<PlmLink>();

        public ProjectFile()
        {
            /* Forget to update ruleContext causes PlmInput to not get 'PartOfFilter' correctly evaluated */
            ruleContext[RuleEvaluator.RULE_FILE] = this;
        }
        /// <summary>
        /// Setting null also stores null as the project in the rule context.
        /// </summary>
        public virtual Project Project
        {
            get
            {
                return _project;
            }
            set
            {
                /* A ProjectFile must set its parent as the Project for the rule context */
                _project = value;
                ruleContext[RuleEvaluator.RULE_PROJECT] = _project;
            }
        }
        public virtual string CadFileName
        {
            get
            {
                // When no name was set, the last segment of CadPath is used, so dir\a.sch gives
                // a.sch.
                if (string.IsNullOrWhiteSpace(_cadFileName) && !String.IsNullOrWhiteSpace(CadPath))
                {
                    return System.IO.Path.GetFileName(CadPath);
                }
                else
                {
                    return _cadFileName;
                }
            }
            set
            {
                _cadFileName = value;
            }
        }
        public virtual string GetProjectRelativeCadPath()
        {
            string retVal = this.CadPath;
            string prjLocation = this.Project?.ProjectDir;

            // string.Contains is case-sensitive, so the project directory is stripped only when it
            // appears with the same casing. For example, removing C:\P from C:\P\src\a.sch leaves
            // \src\a.sch, with its leading separator. A null path or a missing project returns
            // CadPath as is.
            if (retVal != null && this.Project != null
                && !String.IsNullOrWhiteSpace(prjLocation) && retVal.Contains(prjLocation))
            {
                retVal = retVal.ReplaceCaseInsensitive(prjLocation, "");
            }

            return retVal;
        }

        public virtual string GetProjectRelativePlmPath()
        {
            string retVal = PlmPath;
            string prjPlmLocation = Project?.PlmPath;
            // Strips the project's PlmPath the same way, except that a blank or whitespace-only
            // PlmPath on this file is returned unchanged.
            if (!String.IsNullOrWhiteSpace(retVal) && this.Project != null
                && !String.IsNullOrWhiteSpace(prjPlmLocation) && retVal.Contains(prjPlmLocation))
            {
                retVal = retVal.ReplaceCaseInsensitive(prjPlmLocation, "");
            }

            return retVal;
        }

        /// <summary>
        /// An explicit PlmFileName wins. Otherwise the PlmNamingRule is evaluated, and a non-blank
        /// defaultFileName switches on the evaluator's useCadNameOnFail argument.
        /// </summary>
        public virtual string CalculatePlmFileName(string defaultFileName = "")
        {
            string fileName = PlmFileName;
            if (String.IsNullOrWhiteSpace(fileName))
            {
                try
                {
                    bool useCadNameOnFail = !String.IsNullOrWhiteSpace(defaultFileName);

                    fileName = RuleEvaluator.EvaluateRule(this,
                        GetConfigRules().PlmNamingRule, useCadNameOnFail);
                }
                catch (IntegrationException)
                {
                    // On an IntegrationException the rule is evaluated again with that flag off,
                    // which can throw out of this method. Only the extension part of that result
                    // is kept and appended to defaultFileName.
                    string nameExtension = StringUtil.GetFileExtensions(RuleEvaluator.EvaluateRule(this,
                            GetConfigRules().PlmNamingRule, false), false);
                    fileName = defaultFileName + nameExtension;
                }
            }

            string defaultExtension = null;
            //add the extension is the filename doesn't have it and we have a default extension
            if (StringUtil.GetFileExtensions(fileName, false).IsEmpty() && !Extension.IsEmpty())
            {
                defaultExtension = Extension;
            }

            if (!String.IsNullOrWhiteSpace(defaultExtension))
            {
                // Adds a dot only when neither side already supplies one at the join, so Board
                // with pcbbrd.cvd gives Board.pcbbrd.cvd.
                if (!fileName.EndsWith(".") && !defaultExtension.StartsWith("."))
                {
                    defaultExtension = "." + defaultExtension;
                }
                fileName += defaultExtension;
            }

            return fileName.MakeValidFileName();
        }

        public string CalculatePlmPath()
        {
            String plmSubpath = "";
            // A blank PlmSubFolderRule yields an empty subpath before path cleanup.
            if (!String.IsNullOrWhiteSpace(GetConfigRules().PlmSubFolderRule))
            {
                plmSubpath = RuleEvaluator.EvaluateRule(this,
                    GetConfigRules().PlmSubFolderRule, false);
            }

            return plmSubpath.MakeValidPathName();
        }
        public virtual string PlmFileName
        {
            get
            {
                return _plmFileName;
            }
            set
            {
                _plmFileName = value;
            }
        }
        public virtual string FileKind
        {
            get
            {
                return _fileKind;
            }
            set
            {
                _fileKind = value;
            }
        }
        public virtual string Extension
        {
            get
            {
                // Priority is the explicit extension, then the extension of PlmFileName, then an
                // empty string. Subclasses supply their own default only when this returns empty.
                if (!_extension.IsEmpty())
                {
                    return _extension;
                }

                //compute default extension from PlmFileName
                string plmFileName = PlmFileName;
                if (!plmFileName.IsEmpty())
                {
                    string extension = StringUtil.GetFileExtensions(plmFileName, true);
                    if (!extension.IsEmpty())
                    {
                        return extension;
                    }
                }

                return "";
            }
            set
            {
                _extension = value;
            }
        }
        public virtual string CadPath
        {
            get
            {
                return _cadPath;
            }
            set
            {
                _cadPath = value;
            }
        }
        public bool ReservedInPlm
        {
            get
            {
                return _reservedInPlm;
            }
            set
            {
                _reservedInPlm = value;
            }
        }
        public string ReservedByUser
        {
            get
            {
                return _reservedByUser;
            }
            set
            {
                _reservedByUser = value;
            }
        }

        public virtual bool IsVirtual
        {
            get
            {
                return _isVirtual; 
            }
            set
            {
                _isVirtual = value;
            }
        }

        /// <summary>
        /// BomHeader and PcbBoard replace only this getter with their own fallbacks, so this setter
        /// still writes _metadataId for them.
        /// </summary>
        public virtual string MetadataId
        {
            get
            {
                //if metadataId not specified
                if (String.IsNullOrWhiteSpace(_metadataId))
                {
                    //... use CAD file name
                    return CadFileName;
                }
                else
                {
                    //... use value set explicitly
                    return _metadataId;
                }
            }
            set
            {
                _metadataId = value;
            }
        }

        /// <summary>
        /// Unlike Project.GetFieldValue, there is no fallback for unqualified fields. Variable:Rev
        /// in file context reads PlmProperties[Rev] and Property:Rev elsewhere reads
        /// CadProperties[Rev]; anything else, including a missing key, keeps the base result.
        /// </summary>
        public override object GetFieldValue(string context, string field)
        {
            object retVal = base.GetFieldValue(context, field);

            string fieldValue = null;
            Dictionary<string, string> properties;
            string fieldPrefix = "";
            if (RuleEvaluator.RULE_FILE.Equals(context))
            {
                properties = this.PlmProperties;
                fieldPrefix = "Variable";
            }
            else
            {
                properties = this.CadProperties;
                fieldPrefix = "Property";
            }

            // With a limit of three parts, a:b:c:d splits into a, b and c:d, and only the second
            // part is used as the key.
            string[] fieldNameAndQualifier = field.Split(new char[] { ':' }, 3);
            if (fieldNameAndQualifier.Length > 1
                && fieldPrefix.Equals(fieldNameAndQualifier[0]))
            {
                field = fieldNameAndQualifier[1];
                if (properties.TryGetValue(field, out fieldValue))
                {
                    retVal = fieldValue;
                }
            }

            return retVal;
        }
    }
}
