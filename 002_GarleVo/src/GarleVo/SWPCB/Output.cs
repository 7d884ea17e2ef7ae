/*
 * Holds the settings of one generation output: its type, the generation path that applies, the
 * folder to write to and whether the result is zipped to CadPath. CSwPCB.GenerateOutput reads the
 * flags in the order ManualGeneration, CanGenerateFiles, CanGenerateReport, CanGenerateNetlist.
 * GetOutputs copies template outputs with the copy constructor. Each constructor, except the copy
 * constructor given null, registers the instance in the inherited ruleContext under
 * RuleEvaluator.RULE_OUTPUT.
 */
using SolidworksPCBCommon.Rules;
using System;

namespace GarleVo.SWPCB
{
    /// <summary>
    /// Value object for swg integration context. Store the data with a reference to an cad object 
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    public class Output : ProjectFile
    {
        private string _outputerName;
        private string _uiName;            
        private string _variant;           
        private bool _supportVariants;     
        private string _type;
        private bool _canGenerateNetlist;
        private bool _canGenerateFiles;
        private bool _canGenerateReport;
        private bool _requireArchiving;
        private bool _requireCompile;
        private string _outputFolder;
        /// <summary>
        /// A new Output starts as manual, so GenerateOutput just returns its folder until this is
        /// set false.
        /// </summary>
        private bool _manualGeneration = true;
        
        public Output() : base()
        {
            ruleContext[RuleEvaluator.RULE_OUTPUT] = this;
        }
        public Output(string type) : base()
        {
            _type = type;
            ruleContext[RuleEvaluator.RULE_OUTPUT] = this;
        }

        public Output(string type, string uiName, bool supportVariants, string extension = "out") : base()
        {
            _supportVariants = supportVariants;
            _type = type;
            _uiName = uiName;
            // The extension defaults to out when the caller gives none.
            base.Extension = extension;
            ruleContext[RuleEvaluator.RULE_OUTPUT] = this;
        }

        //Copy constructor
        public Output(Output copyFrom)
        {
            // A null source returns early: fields keep their defaults, ManualGeneration stays
            // true, and no RULE_OUTPUT entry is made in ruleContext.
            if (copyFrom == null)
                return;
            // Copies the listed settings plus CadPath and Extension; any other inherited state is
            // not copied here.
            _outputerName = copyFrom.OutputerName;
            _uiName = copyFrom.UiName;
            _variant = copyFrom.Variant;
            _supportVariants = copyFrom.SupportVariants;
            _type = copyFrom.Type;
            _canGenerateNetlist = copyFrom.CanGenerateNetlist;
            _canGenerateFiles = copyFrom.CanGenerateFiles;
            _canGenerateReport = copyFrom.CanGenerateReport;
            _requireArchiving = copyFrom.RequireArchiving;
            _requireCompile = copyFrom.RequireCompile;
            _outputFolder = copyFrom.OutputFolder;
            _manualGeneration = copyFrom.ManualGeneration;
            CadPath = copyFrom.CadPath;
            Extension = copyFrom.Extension;
            ruleContext[RuleEvaluator.RULE_OUTPUT] = this;
        }

        public string OutputerName
        {
            get { return _outputerName; }
            set { _outputerName = value; }
        }

        public string UiName
        {
            get { return _uiName; }
            set { _uiName = value; }
        }

        public string Variant
        {
            get { return _variant; }
            set { _variant = value; }
        }

        public bool SupportVariants
        {
            get { return _supportVariants; }
            set { _supportVariants = value; }
        }

        public string Type
        {
            get { return _type; }
            set { _type = value; }
        }

        public override string ToString()
        {
            // An Output prints as its CadPath, the archive target that GenerateOutputs zips to.
            return CadPath;
        }

        public bool CanGenerateNetlist
        {
            get { return _canGenerateNetlist; }
            set { _canGenerateNetlist = value; }
        }

        public bool CanGenerateFiles
        {
            get { return _canGenerateFiles; }
            set { _canGenerateFiles = value; }
        }

        public bool CanGenerateReport
        {
            get { return _canGenerateReport; }
            set { _canGenerateReport = value; }
        }

        public bool RequireArchiving
        {
            get { return _requireArchiving; }
            set { _requireArchiving = value; }
        }

        public bool RequireCompile
        {
            get { return _requireCompile; }
            set { _requireCompile = value; }
        }

        public string OutputFolder
        {
            get { return _outputFolder; }
            set { _outputFolder = value; }
        }

        public bool ManualGeneration
        {
            get { return _manualGeneration; }
            set { _manualGeneration = value; }
        }
    }
}
