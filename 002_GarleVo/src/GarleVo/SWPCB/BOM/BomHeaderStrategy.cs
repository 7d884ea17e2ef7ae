/*
 * Base for classes that build a project's list of BOM headers, holding the project they read from.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;
using SolidworksPCBCommon;

namespace GarleVo.SWPCB.BOM
{
    [ComVisible(false)]
    public abstract class BomHeaderStrategy
    {
        protected Project project;

        abstract public List<BomHeader> GetBomHeaders();


        protected BomHeaderStrategy(Project project)
        {
            this.project = project;
        }
    }
}
