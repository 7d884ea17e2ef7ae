/*
 * Component filter for BOM headers that keeps every component; GetBomHeaders in the PCB connector
 * gives it to each header it creates.
 */
namespace DortaNia
{
    using System.Collections.Generic;

    using GarleVo.SWPCB;
    using GarleVo.SWPCB.BOM;

    /// <summary>
    /// Accepts all components.
    /// No filtration.
    /// </summary>
    public class BomFiltrationAcceptAllStrategy : BomFiltrationStrategy
    {
        public override bool AcceptBomComponent(Component component, Dictionary<string, object> bomContext)
        {
            return true;
        }
    }
}
