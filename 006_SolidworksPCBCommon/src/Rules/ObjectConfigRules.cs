/*
 * Bundles the configuration rules for one integrated object: naming, subfolder and extension rule
 * strings, an export switch, extra named rules, and the list of property mapping rules. ToCAD and
 * ToPLM each filter that list by direction.
 */
using SolidworksPCBCommon.Rules;
using System.Collections.Generic;

namespace SolidworksPCBCommon.Rules
{
    public class ObjectConfigRules
    {
        public const string NAMING_RULE_NAME = "NameRule";
        public const string SUBFOLDER_RULE_NAME = "SubFolder";
        public const string EXTENSION_RULE_NAME = "Extension";

        private List<PropertyMappingRule> _propertyMappingRules = new List<PropertyMappingRule>();
        private string _plmNamingRule;
        private string _plmSubFolderRule;
        private string _plmExtensionRule;
        private bool _doExport;


        /// <summary>
        /// Free-form rules keyed by name, using the dictionary's default case-sensitive comparer.
        /// GetRule reads only this dictionary, not the three typed rule properties.
        /// </summary>
        public Dictionary<string, string> OtherRules = new Dictionary<string, string>();


        public string PlmNamingRule
        {
            get { return _plmNamingRule; }
            set { _plmNamingRule = value; }
        }

        public string PlmSubFolderRule
        {
            get { return _plmSubFolderRule; }
            set { _plmSubFolderRule = value; }
        }

        public string PlmExtensionRule
        {
            get { return _plmExtensionRule; }
            set { _plmExtensionRule = value; }

        }

        public string GetRule(string ruleName)
        {
            return OtherRules.ContainsKey(ruleName) ? OtherRules[ruleName] : null ;
        }

        /// <summary>
        /// Returns the live list, so callers add and remove rules through it, and ToCAD and ToPLM
        /// see those changes on their next call.
        /// </summary>
        public List<PropertyMappingRule> PropertyMappingRules { get { return this._propertyMappingRules; } }

        /// <summary>
        /// Rules with direction FromPLM (also named ToCAD), i.e. values written into the design.
        /// </summary>
        public List<PropertyMappingRule> ToCAD()
        {
            // FindAll builds a new list on each call. Editing that list leaves the stored rules
            // untouched, although the rule objects themselves are shared.
            return this._propertyMappingRules.FindAll(rule => rule.MappingDirection == MappingDirection.FromPLM);
        }

        /// <summary>
        /// Rules with direction ToPLM (also named FromCAD), i.e. values written into the vault.
        /// </summary>
        public List<PropertyMappingRule> ToPLM()
        {
            return this._propertyMappingRules.FindAll(rule => rule.MappingDirection == MappingDirection.ToPLM);
        }

        public bool DoExport
        {
            get { return _doExport; }
            set { _doExport = value; }
        }
    }
}
