/*
 * Config element for one field mapping between a Cad name and a Pdm name, keyed in its collection
 * by Cad. Direction is stored as text and parsed into FieldMappingDirection, which decides which
 * side Source and Target read and write. The Create, Write and Search flags decide, through
 * MatchDirection, which operations the field takes part in.
 */
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;
using SolidworksPCBCommon.Configs.Sections;
using SolidworksPCBCommon.Rules;
using System;

namespace SolidworksPCBCommon.Configs.Sections
{
    public class FieldConfiguration: BasicConfigElement
    {
        private string _uniqueId;

        public ObjectConfigurationBase ParentObjectConfig { get; set; }

        /// <summary>
        /// Primary key: when a Field collection is read, the provider uses this value as the
        /// dictionary key.
        /// </summary>
        [Configuration("Cad", IsRequired = true, IsPrimaryKey = true, DefaultValue = "")]
        public string Cad { get; set; }

        [Configuration("Pdm", IsRequired = false)]
        public string Pdm { get; set; }

        public string Source
        {
            // ToPdm reads from Cad; any other direction reads from Pdm.
            get { return MappingDirection == FieldMappingDirection.ToPdm ? Cad : Pdm; }
            set { if (MappingDirection == FieldMappingDirection.ToPdm) { Cad = value; } else { Pdm = value; } }
        }

        public string Target
        {
            // Any direction other than FromPdm reads Pdm, and FromPdm reads Cad.
            get { return MappingDirection != FieldMappingDirection.FromPdm ? Pdm : Cad; }
            set { if (MappingDirection == FieldMappingDirection.ToPdm) { Pdm = value; } else { Cad = value; } }
        }

        [Configuration("Create", IsRequired = false, DefaultValue = true)]
        public bool Create { get; set; }

        [Configuration("Write", IsRequired = false, DefaultValue = true)]
        public bool Write { get; set; }

        [Configuration("Search", IsRequired = false, DefaultValue = false)]
        public bool Search { get; set; }

        [Configuration("Hidden", IsRequired = false, DefaultValue = false)]
        public bool Hidden { get; set; }

        [Configuration("Direction", IsRequired = true)]
        public string Direction { get; set; }

        public FieldMappingDirection MappingDirection
        {
            // An empty or blank Direction means ToPdm. Otherwise the name is parsed ignoring case,
            // so "frompdm" gives FromPdm, and an unknown name makes Enum.Parse throw.
            get { return String.IsNullOrWhiteSpace(Direction) ? FieldMappingDirection.ToPdm : (FieldMappingDirection)Enum.Parse(typeof(FieldMappingDirection), Direction, true); }
            set { Direction = Enum.GetName(typeof(FieldMappingDirection), value); }
        }

        public string UniqueId
        {
            get {
                // Generated on first read and then kept, so it stays stable for this instance but
                // differs between loads. It carries no Configuration attribute, so it is never
                // saved.
                if (String.IsNullOrWhiteSpace(_uniqueId))
                {
                    _uniqueId = Guid.NewGuid().ToString();
                }
                return _uniqueId;
            }
        }

        public string GetTargetContext()
        {
            return RuleEvaluator.GetObjectFromRule(Target);
        }

        public bool MatchDirection(FieldDirection direction)
        {
            switch(direction)
            {
                case FieldDirection.Create:
                    return Create;
                case FieldDirection.Write:
                    return Write;
                case FieldDirection.Search:
                    return Search;
                case FieldDirection.Any:
                    // Any is true when at least one of the three flags is set; values outside the
                    // listed cases fall through to false.
                    return Search || Create || Write;                
            }
            return false;
        }
    }
}
