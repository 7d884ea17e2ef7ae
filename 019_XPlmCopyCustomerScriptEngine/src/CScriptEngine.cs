/*
 * Exposes the handlers in CMainModule to COM clients. RunMacro and RunMacro2 take a method name
 * and two arguments and invoke the matching public CMainModule method through late binding. Each
 * instance counts as one user of the shared application: the constructor registers it and Destroy
 * releases it.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace XPlmCopyCustomerScriptEngine

{
    [Guid("B98493EC-7B68-413E-BC15-39F3D6D84929")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComClass("B98493EC-7B68-413E-BC15-39F3D6D84929", "99E73FCA-1EC4-491D-BB98-DCFB57DC4C01", "A83DC7FE-94FC-462F-A867-237B2DF0A821")]
	public class CScriptEngine: CScriptEngine._CScriptEngine
    {
        #region "Constructors"
        public CScriptEngine()
        {
            // Each instance must be matched by exactly one Destroy call. Otherwise the shared user
            // count never reaches zero, or reaches it while other engines still use the
            // application.
            m_MainModule = new CMainModule();
            MUtilities.initApplication();
        }

        public void Destroy()
        {
            MUtilities.releaseApplication();
        }
        #endregion
        #region "Constants"
        /// <summary>
        /// These repeat the class, interface and event GUIDs given in the ComClass attribute and
        /// must stay identical to them.
        /// </summary>
        public const string ClassID = "B98493EC-7B68-413E-BC15-39F3D6D84929";
		public const string InterfaceID = "99E73FCA-1EC4-491D-BB98-DCFB57DC4C01";
		public const string EventID = "A83DC7FE-94FC-462F-A867-237B2DF0A821";
		#endregion

		#region "Variables"
		// local object references
		private CMainModule m_MainModule;
        #endregion

        #region "Data Initialization"
        public void RunMacro(string methodName, ref CalroTec.CParameterList pInput, ref CalroTec.CParameterList pOutput)
        {
            try
            {
                // methodName must name a public CMainModule method; the lookup happens at run
                // time, so an unknown name fails only when called, and that failure is rethrown to
                // the COM caller.
                Versioned.CallByName(m_MainModule, methodName, CallType.Method, new object[] { pInput, pOutput });
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                throw;
            }
        }
        #endregion
        public void RunMacro2(string methodName, ref CalroTec.CXPlmDocument pInput, ref CalroTec.CXPlmDocument pOutput)
        {
            try
            {
                Versioned.CallByName(m_MainModule, methodName, CallType.Method, new object[] { pInput, pOutput });
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                throw;
            }
        }

        [Guid("99E73FCA-1EC4-491D-BB98-DCFB57DC4C01")]
        [ComVisible(true)]
        public interface _CScriptEngine
        {
            /// <summary>
            /// Late-bound COM clients call members by these dispatch ids, so renumbering them
            /// changes the contract.
            /// </summary>
            [DispId(1)]
            void RunMacro(string methodName, ref CalroTec.CParameterList pInput, ref CalroTec.CParameterList pOutput);
            [DispId(2)]
            void RunMacro2(string methodName, ref CalroTec.CXPlmDocument pInput, ref CalroTec.CXPlmDocument pOutput);
            [DispId(3)]
            void Destroy();
        }
    }
}
