/*
 * Represents the board as a virtual project file with fixed defaults: its extension falls back to
 * pcbbrd.cvd and its metadata id to pcb_board when none was set.
 */
using System;
using System.Runtime.InteropServices;
using SolidworksPCBCommon;

namespace GarleVo.SWPCB
{
    [ComVisible(false)]
    public class PcbBoard : ProjectFile
    {
        public const string DEFAULT_PCB_BOARD_EXTENSION = "pcbbrd";

        public PcbBoard()
            :base()
        {
            this.IsVirtual = true;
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
                    // Reached only when base.Extension finds neither an explicit extension nor one
                    // on PlmFileName.
                    return DEFAULT_PCB_BOARD_EXTENSION + ".cvd";
                }
            }
        }

        /// <summary>
        /// Unlike the base, an unset id never falls back to CadFileName, so every board without an
        /// explicit id shares the same metadata key.
        /// </summary>
        public override string MetadataId
        {
            get
            {
                //if metadataId not specified
                if (String.IsNullOrWhiteSpace(_metadataId))
                {
                    //... use constant pcb_board
                    return "pcb_board";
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
