/*
 * Represents a bill of materials as a virtual project file, optionally tied to one variant, and
 * filters component lists through a pluggable strategy. Setting Variant also stores it in the rule
 * context, so rule evaluation on this header sees the chosen variant. FilterBom passes each
 * component and a caller-supplied context to the strategy. Extension and MetadataId supply
 * defaults only when nothing was set explicitly.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using SolidworksPCBCommon;
using SolidworksPCBCommon.Rules;
namespace GarleVo.SWPCB.BOM
{
    [ComVisible(false)]
    public class BomHeader : ProjectFile
    {
        public const string DEFAULT_BOM_HEADER_EXTENSION = "pcbbom";

        bool _isVariantSpecific = false;
        Variant _variant = null;
        BomFiltrationStrategy _bomFiltrationStrategy;

        public BomHeader()
            : base()
        {
            this.IsVirtual = true;
        }

        public bool IsVariantSpecific
        {
            get
            {
                return _isVariantSpecific;
            }
            set
            {
                _isVariantSpecific = value;
            }
        }

        public Variant Variant
        {
            get
            {
                return _variant;
            }
            set
            {
                _variant = value;
                // Setting null also writes null into the rule context, replacing any earlier
                // variant there.
                GetRuleContext()[RuleEvaluator.RULE_VARIANT] = _variant;
            }
        }

        public BomFiltrationStrategy BomFiltrationStrategy
        {
            get
            {
                return _bomFiltrationStrategy;
            }
            set
            {
                _bomFiltrationStrategy = value;
            }
        }
        /// <summary>
        /// Without a strategy the input list itself is returned, not a copy. With a strategy, a new
        /// list keeps the accepted components in their original order, and the context is passed
        /// through unchanged, even when null.
        /// </summary>
        public List<Component> FilterBom(List<Component> unfilteredBom, Dictionary<string, object> filtrationContext = null)
        {
            if (BomFiltrationStrategy == null)
            {
                return unfilteredBom;
            }

            List<Component> filteredBom = new List<Component>();
            foreach (Component component in unfilteredBom)
            {
                if (BomFiltrationStrategy.AcceptBomComponent(component, filtrationContext))
                {
                    filteredBom.Add(component);
                }
            }

            return filteredBom;
        }

        public override string Extension
        {
            get
            {
                string ext = base.Extension;
                if (!ext.IsEmpty())
                {
                    return ext;
                }
                else
                {
                    // Reached only when there is neither an explicit extension nor one on
                    // PlmFileName, giving pcbbom.cvd.
                    return DEFAULT_BOM_HEADER_EXTENSION + ".cvd";
                }
            }
        }

        /// <summary>
        /// A variant-specific header whose variant has Id A yields A_variant_bomheader. A header
        /// flagged variant-specific but lacking a usable variant id falls back to the base, which
        /// uses CadFileName.
        /// </summary>
        public override string MetadataId
        {
            get
            {
                //if metadataId not specified
                if (String.IsNullOrWhiteSpace(_metadataId))
                {
                    // if variant-specific...
                    if (IsVariantSpecific && Variant != null && !String.IsNullOrWhiteSpace(Variant.Id))
                    {
                        //... use variant id and a constant
                        return Variant.Id + "_variant_bomheader";
                    }
                    else if (!IsVariantSpecific)
                    {
                        //... use a constant
                        return "nonvariant_bomheader";
                    }
                    else
                    {
                        //... use default from base
                        return base.MetadataId;
                    }
                }
                else
                {
                    //... use value set explicitly
                    return _metadataId;
                }
            }
        }

    }
}
