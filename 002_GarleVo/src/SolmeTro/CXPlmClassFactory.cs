using System.Runtime.InteropServices;
using CalroTec;

namespace SolmeTro
{
    /// <summary>The suite application object: configuration access for the add-ins and engines.</summary>
    public interface IXPlmApplication
    {
        /// <summary>The message text, or null when the id is absent.</summary>
        string GetMessage(string id);

        /// <summary>The property's value, or null when it is absent.</summary>
        string GetProperty(string name);
    }

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-000000000102"), CoClass(typeof(CXPlmComApplicationClass))]
    public interface CXPlmComApplication : IXPlmApplication { }

    /// <summary>The application object as the Windows add-ins name it; the same object as CXPlmComApplication.</summary>
    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-000000000103"), CoClass(typeof(CXPlmComApplicationClass))]
    public interface CXPlmWinApplication : IXPlmApplication { }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None), ProgId("SolmeTro.CXPlmComApplication")]
    public class CXPlmComApplicationClass : CXPlmComApplication, CXPlmWinApplication
    {
        public string GetMessage(string id) => XPlmConfiguration.GetMessage(id);

        public string GetProperty(string name) => XPlmConfiguration.GetProperty(name);
    }

    public interface IXPlmClassFactory
    {
        /// <summary>The process's application object (created on the first call).</summary>
        CXPlmComApplication Create();

        /// <summary>Releases the application object.</summary>
        void Destroy();
    }

    [ComImport, Guid("3C1E5F10-0A11-4C2B-8D01-000000000104"), CoClass(typeof(CXPlmClassFactoryClass))]
    public interface CXPlmClassFactory : IXPlmClassFactory { }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None), Guid("AE24E3FB-3747-45F8-9225-FEEBB0585EC0"), ProgId("SolmeTro.CXPlmClassFactory")]
    public class CXPlmClassFactoryClass : CXPlmClassFactory
    {
        private static CXPlmComApplicationClass application;
        private static readonly object sync = new object();

        public CXPlmComApplication Create()
        {
            lock (sync)
            {
                if (application == null)
                {
                    XPlmConfiguration.Read();
                    application = new CXPlmComApplicationClass();
                }
                return application;
            }
        }

        public void Destroy()
        {
            lock (sync) application = null;
        }
    }

    /// <summary>A connection to a PLM system: the vault connector (PDMPConnector.CPDMPConnector) implements it.</summary>
    public interface CXPlmComConnection
    {
        IXPlmDocument InvokeMethod(IXPlmDocument pDocument);
    }
}
