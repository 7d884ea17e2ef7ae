/*
 * Models a PCB component as a project file with an identifier and a bill-of-materials quantity.
 * Construction registers the component in its rule context and marks it virtual. A copy
 * constructor duplicates another component.
 */
using System.Collections.Generic;
using SolidworksPCBCommon;
using SolidworksPCBCommon.Rules;

namespace GarleVo.SWPCB
{
    [System.Runtime.InteropServices.ComVisible(false)]
    public class Component : ProjectFile
    {
        /// <summary>
        /// Combined with ".cvd" for virtual components when no extension is set.
        /// </summary>
        public const string DEFAULT_PART_FILE_EXTENSION = "swpcb";

        /// <summary>
        /// Name of the component
        /// </summary>
        private string _componentID;

        /// <summary>
        /// Quantity of the component(s)
        /// </summary>
        private int _quantityInBom;

        public Component()
        {
            // Registers this instance under the part key of its rule context so rule evaluation
            // can reach the component.
            GetRuleContext()[RuleEvaluator.RULE_PART] = this;
            IsVirtual = true;
        }

        /// <summary>
        /// returns the quantity in bom for this component
        /// </summary>
        public int QuantityInBom
        {
            get { return _quantityInBom; }
            set { _quantityInBom = value; }
        }

        /// <summary>
        /// returns the Id for this component
        /// </summary>
        public string ComponentId
        {
            get
            {
                return _componentID;
            }
            set { _componentID = value; }
        }

        /// <summary>
        /// part file extension
        /// </summary>
        public override string Extension
        {
            get
            {
                var extension = base.Extension;
                // With an empty base extension, a virtual component reports "swpcb.cvd" and a
                // non-virtual one "swpcb".
                return extension.IsEmpty()
                    ? DEFAULT_PART_FILE_EXTENSION + (IsVirtual ? ".cvd" : "")
                    : extension;
            }
        }

        /// <summary>
        /// Initializes a part
        /// </summary>
        public Component(Component otherComponent) : this()
        {
            // Copies every public property that can be both read and written, looked up by name on
            // the source; a name missing on the source's type sets null.
            foreach (var pi in GetType().GetProperties())
            {
                if (!pi.CanRead || !pi.CanWrite) continue;
                var value = otherComponent.GetType().GetProperty(pi.Name)?.GetValue(otherComponent);
                pi.SetValue(this, value);
            }
            ComponentId = otherComponent.ComponentId;
            // Links are appended to the lists this component already holds.
            CadLinks.AddRange(otherComponent.CadLinks);
            PlmLinks.AddRange(otherComponent.PlmLinks);
            // Fresh dictionaries give the copy its own property maps, replacing any instance the
            // reflection loop may have assigned, so edits to one component do not change the
            // other.
            CadProperties = new Dictionary<string, string>(otherComponent.CadProperties);
            PlmProperties = new Dictionary<string, string>(otherComponent.PlmProperties);
        }
    }
}
