/*
 * Defines a per-component yes/no test that BomHeader.FilterBom applies to each BOM entry.
 */
using System.Collections.Generic;
namespace GarleVo.SWPCB.BOM
{
    public abstract class BomFiltrationStrategy
    {
        public abstract bool AcceptBomComponent(Component component, Dictionary<string, object> bomContext);
    }
}
