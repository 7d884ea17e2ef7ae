/*
 * Exposes a COM class whose Invoke reads a method name from the "functionmodule" field of the
 * request's "XPlmHeader" structure. It then calls the public CXPlmFunctionModule method of that
 * name by reflection, passing the whole request document and returning its result. The constructor
 * sets up the shared CXPlmGlobal state non-interactively before any call.
 */
using System;
using System.Runtime.InteropServices;
using GarleVo.FenraTra;
using System.Reflection;
using CalroTec;
using SolidworksPCBCommon.Helpers;

namespace GarleVo
{
	[Guid("97F2D6E0-7F32-4BBE-B8C0-C82E0717B2F6")]
	[ClassInterface(ClassInterfaceType.None)]
	[ProgId("GarleVo.CGarleVo")]
	[ComVisible(true)]
	public class CGarleVo: IGarleVo
	{
		/// <summary>
		/// One module per COM object, so every Invoke call on this object reaches the same module
		/// instance.
		/// </summary>
		private CXPlmFunctionModule m_FunctionModule;
		public CGarleVo()
		{
			m_FunctionModule = new CXPlmFunctionModule();
			CXPlmGlobal.Init(false);
		}

		//------------------------------------------------
		public IXPlmDocument Invoke(IXPlmDocument pInput)
		{
			if (CXPlmGlobal.Logger.LogEnabled)
			{
				CXPlmGlobal.Logger.logMethodStart();
			}

			IXPlmDocument ret = null;
			IField pField = null;

			if (pInput != null)
			{
				// Any missing link in this chain gives null, which InvokeMethod turns into the
				// 'functionmodule is not defined' exception.
				pField = pInput.ParameterList?.StructureCollection?.getItemByName("XPlmHeader")?.getFieldByName("functionmodule");
				ret = (IXPlmDocument)InvokeMethod(pInput, pField);
			}
			if (CXPlmGlobal.Logger.LogEnabled)
			{
				CXPlmGlobal.Logger.logMethodEnd();
			}
			return ret;
		}

		//------------------------------------------------
		//------------------------------------------------
		//------------------------------------------------
		private object InvokeMethod(IXPlmDocument pInput, IField pFunctionModule)
		{
			if (CXPlmGlobal.Logger.LogEnabled)
			{
				CXPlmGlobal.Logger.logMethodStart();
			}

			object ret = null;
			string methodName = "";

			try
			{
				//-------------------------------------------------------------------
				//Get Method
				//-------------------------------------------------------------------
				if (pFunctionModule == null)
				{
					throw new Exception("The tag 'functionmodule' is not defined in the header structure.");
				}
				//-------------------------------------------------------------------
				//Invoke function
				//-------------------------------------------------------------------
				if (pInput != null)
				{
					methodName = pFunctionModule.Value.ToString();

					object[] args = { pInput };
					// The lookup matches the exact, case-sensitive public method name, and the
					// method found receives the request document as its only argument.
					MethodInfo method = typeof(CXPlmFunctionModule).GetMethod(methodName);
					if (method == null)
                    {
						throw new Exception(String.Format("The function '{0}' does not exist in function module.", methodName));
					}

					try
					{
						ret = method.Invoke(m_FunctionModule, args);
					}
					catch (Exception ex)
					{
						// Throws what getRootException returns for the caught exception instead of
						// the reflection wrapper raised by MethodInfo.Invoke.
						throw ex.getRootException();
					}
				}

				// Reached only on success, so a failed call logs a start entry without an end
				// entry.
				if (CXPlmGlobal.Logger.LogEnabled)
				{
					CXPlmGlobal.Logger.logMethodEnd();
				}
				return ret;
			}
			catch (Exception)
			{
				throw;
			}
		}

		//------------------------------------------------
	}
}
