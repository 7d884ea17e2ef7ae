/*
 * Describes one mapping between a design-side property name and a vault-side property name. Source
 * and Target resolve which of the two is read and which is written, according to the direction.
 */
namespace SolidworksPCBCommon.Rules
{
    public class PropertyMappingRule
    {
        private string _cadSide;
        private string _plmSide;
        private MappingDirection _mappingDirection;

        public string CadSide 
        { 
            get
            {
                return _cadSide;
            }
            set
            {
                _cadSide = value;
            }
        }

        public string PlmSide
        {
            get
            {
                return _plmSide;
            }
            set
            {
                _plmSide = value;
            }
        }

        public MappingDirection MappingDirection
        {
            get
            {
                return _mappingDirection;
            }
            set
            {
                _mappingDirection = value;
            }
        }

        public string Source
        {
            get
            {
                // FromCAD (= ToPLM) reads the design side as source, FromPLM (= ToCAD) the vault side.
                return MappingDirection == MappingDirection.FromCAD ? CadSide : PlmSide;
            }
            set
            {
                // This test mirrors the getter: assigning Source for FromCAD fills CadSide, and
                // for any other direction fills PlmSide.
                if ( MappingDirection == MappingDirection.FromCAD )
                {
                    CadSide = value;
                }
                else
                {
                    PlmSide = value;
                }
            }
        }

        /// <summary>
        /// For FromCAD the target is PlmSide, and for FromPLM it is CadSide; in both cases this is
        /// the field that Source does not use.
        /// </summary>
        public string Target
        {
            get
            {
                return MappingDirection != MappingDirection.FromPLM ? PlmSide : CadSide;
            }
            set
            {
                if (MappingDirection == MappingDirection.FromCAD)
                {
                    PlmSide = value;
                }
                else
                {
                    CadSide = value;
                }
            }

        }
    }
}
