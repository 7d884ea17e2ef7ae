using System.Runtime.InteropServices;
using CalroTec;

namespace DortaNia {
    // The GUID and dispatch ids form the COM contract with callers; changing them breaks existing
    // clients.
    [Guid("646B9E46-1F31-4C7F-9D62-A4AF2F27CEF8")]
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    // There will be impossible to change function names, if we don't turn off this
#pragma warning disable IDE1006
    public interface IScriptEngine {
        [DispId(1)]
        void RunMacro(string methodName, IParameterList pInput, IParameterList pOutput);

        [DispId(2)]
        void RunMacro2(string methodName, IXPlmDocument pInput, IXPlmDocument pOutput);
    }
#pragma warning restore IDE1006
}
