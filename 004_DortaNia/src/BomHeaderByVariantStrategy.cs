/*
 * Builds one variant-specific BOM header per project variant, each carrying its variant; with no
 * variants the list is empty.
 */
namespace DortaNia
{
    using System.Collections.Generic;

    using GarleVo.SWPCB;
    using GarleVo.SWPCB.BOM;

    public class BomHeaderByVariantStrategy : BomHeaderStrategy
    {
        public BomHeaderByVariantStrategy(Project project)
            : base(project)
        {
        }

        public override List<BomHeader> GetBomHeaders()
        {
            // Capacity is set to the variant count, since exactly one header is added per variant.
            var headerList = new List<BomHeader>(this.project.Variants.Count);

            foreach (var v in this.project.Variants)
            {
                var header = new BomHeader();
                header.IsVariantSpecific = true;
                header.Variant = v;
                headerList.Add(header);
            }

            return headerList;
        }
    }
}
