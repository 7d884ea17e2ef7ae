/*
 * Serves as a COM-registered script engine that runs named operations of CMainModule. Constructing
 * it hooks assembly resolution and initialises the application. Each RunMacro call brackets the
 * late-bound operation with BeforeModuleRun and AfterModuleRun. Missing dependencies are looked up
 * by file name under this assembly's folder and loaded from their bytes.
 */
namespace DortaNia
{
    using System;
    using System.IO;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;

    using Microsoft.VisualBasic;

    using CalroTec;

    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("DortaNia.CScriptEngine")]
    [Guid("9ACAA20F-5753-49D6-AE94-C98ED76FBEAE")]
    public class CScriptEngine : IScriptEngine
    {
        readonly CMainModule m_MainModule = new CMainModule();

        public CScriptEngine()
        {
            try
            {
                // The resolver is hooked before initApplication runs, so any assembly resolution
                // during initialisation already goes through the handler below.
                AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;
                if (!CUtilities.initApplication())
                {
                    throw new ArgumentException("Failed to initialize");
                }
            }
            catch (Exception ex)
            {
                // Construction failures are shown to the user instead of thrown, so the
                // constructor still completes and the client gets an instance.
                MessageBox.Show(ex.ToString());
            }
        }

        Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            try
            {
                Assembly result = null;
                // Keeps only the simple name: for example "Foo, Culture=neutral" gives "Foo", and
                // every subfolder is then searched for Foo.dll.
                string assemblyName = args.Name.Split(',')[0];
                string[] dlls = Directory.GetFiles(
                    Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), string.Format("{0}.dll", assemblyName),
                    SearchOption.AllDirectories);

                // The loaded-assembly check runs only when a file was found. An assembly already
                // loaded under the exact full name is returned rather than loaded again. When no
                // file matches, null is returned and the runtime reports the load failure.
                if (dlls != null && dlls.Length > 0 && !this.IsAssemblyLoaded(args.Name, out result))
                {
                    // Loads the first match in the order GetFiles returned them, from its raw
                    // bytes rather than from the file path.
                    result = Assembly.Load(File.ReadAllBytes(dlls[0]));
                }

                return result;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
                return null;
            }
        }

        bool IsAssemblyLoaded(string fullName, out Assembly pAssembly)
        {
            try
            {
                pAssembly = null;

                foreach (Assembly assembly in AppDomain.CurrentDomain.GetAssemblies())

                {
                    if (assembly.FullName == fullName)
                    {
                        {
                            pAssembly = assembly;
                            return true;
                        }
                    }
                }

                return false;
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
                pAssembly = null;
                return false;
            }
        }

        public void RunMacro(
            string methodName,
            IParameterList pInput,
            IParameterList pOutput)
        {
            try
            {
                CUtilities.BeforeModuleRun();

                // If the named operation throws, AfterModuleRun is skipped and the exception goes
                // to errorhandler.
                Interaction.CallByName(this.m_MainModule, methodName, CallType.Method, pInput, pOutput);

                CUtilities.AfterModuleRun();
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
            }
        }

        /// <summary>
        /// Same dispatch as RunMacro, taking XPlm documents as the two arguments; their parameter lists are passed on.
        /// </summary>
        public void RunMacro2(
            string methodName,
            IXPlmDocument pInput,
            IXPlmDocument pOutput)
        {
            try
            {
                CUtilities.BeforeModuleRun();

                Interaction.CallByName(this.m_MainModule, methodName, CallType.Method, pInput?.ParameterList, pOutput?.ParameterList);

                CUtilities.AfterModuleRun();
            }
            catch (Exception e)
            {
                CUtilities.errorhandler(e);
            }
        }
    }
}
