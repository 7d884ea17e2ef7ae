using System.Runtime.InteropServices;
using CalroTec;
using SolmeTro;

namespace XPlmComService
{
    /// <summary>The global service: data shared by every caller of the process, and the route to run a script engine.</summary>
    public interface IGlobalService
    {
        /// <summary>Fields shared by every instance (e.g. an error message handed from an engine to its caller); null until set.</summary>
        IFieldCollection FieldCollection { get; set; }

        /// <summary>Runs a script engine's RunMacro, as the utilities do.</summary>
        void RunMacro(string progId, string methodName, ref IParameterList pInput, ref IParameterList pOutput);
    }

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-000000000201"), CoClass(typeof(CGlobalServiceClass))]
    public interface CGlobalService : IGlobalService { }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None), Guid("E6F61E29-17CA-43FE-B1C1-462488342224"), ProgId("XPlmComService.CGlobalService")]
    public class CGlobalServiceClass : CGlobalService
    {
        private static IFieldCollection shared;

        public IFieldCollection FieldCollection
        {
            get => shared;
            set => shared = value;
        }

        public void RunMacro(string progId, string methodName, ref IParameterList pInput, ref IParameterList pOutput) =>
            new CXPlmUtilitiesClass().RunMacro(progId, methodName, ref pInput, ref pOutput);
    }
}
