/*
 * Builds the single project-wide BOM header, which is not tied to any variant; its Variant is left
 * unset.
 */
namespace DortaNia
{
    using System.Collections.Generic;

    using GarleVo.SWPCB;
    using GarleVo.SWPCB.BOM;

    public class BomHeaderProjectGlobalStrategy : BomHeaderStrategy
    {
        public BomHeaderProjectGlobalStrategy(Project project)
            : base(project)
        {
        }

        public override List<BomHeader> GetBomHeaders()
        {
            List<BomHeader> headerList = new List<BomHeader>();
            // The returned list always holds exactly this one header, whatever variants the
            // project has.
            BomHeader header = new BomHeader();
            header.IsVariantSpecific = false;
            headerList.Add(header);
            return headerList;
        }
    }
}
