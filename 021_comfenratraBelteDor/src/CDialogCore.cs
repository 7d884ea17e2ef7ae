/*
 * Marked obsolete, it extends Core with only a settable parameter list.
 */
using System;
using CalroTec;

namespace com.fenratra.BelteDor
{
    [System.Obsolete("Use class Core instead.")]
    public class CDialogCore : Core
    {
        public IParameterList ConfigParameterList { get; set; }


        public CDialogCore() : base() {}
    }
}
