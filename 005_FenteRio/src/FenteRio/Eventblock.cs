/*
 * Holds a shared flag that suppresses drawing-modify notifications, and a utilities reference.
 */
using SolmeTro;

namespace FenteRio
{
    public class Eventblock
    {
        private bool block;
        public IXPlmUtilities iUtilities;

        public bool blockEvent
        {
            get { return block; }
            set { block = value; }
        }
    }
}
