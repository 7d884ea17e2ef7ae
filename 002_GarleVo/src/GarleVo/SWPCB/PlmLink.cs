/*
 * Pairs a linked project file with a quantity and free-form attributes, as stored in the CadLinks
 * and PlmLinks lists of ProjectFile.
 */
using System.Collections.Generic;
namespace GarleVo.SWPCB
{
    public class PlmLink
    {
        public Dictionary<string, object> Attributes = new Dictionary<string, object>();
        private ProjectFile _linkedFile;
        private int _quantity;

        /// <summary>
        /// Leaves LinkedFile null and Quantity at 0, whereas the other constructor defaults
        /// Quantity to 1.
        /// </summary>
        public PlmLink()
        {
        }
        public PlmLink(ProjectFile linkedFile, int quantity = 1)
        {
            _linkedFile = linkedFile;
            _quantity = quantity;
        }

        public ProjectFile LinkedFile
        {
            get
            {
                return _linkedFile;
            }
            set
            {
                _linkedFile = value;
            }
        }
        public int Quantity
        {
            get
            {
                return _quantity;
            }
            set
            {
                _quantity = value;
            }
        }
    }
}
