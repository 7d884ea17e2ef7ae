using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.IO;
using System.Reflection;
using System.Text;
using CalroTec;
using SolmeTro;
using SolidworksPCBCommon.Helpers;
using SolidworksPCBCommon;
using SolidworksPCBCommon.Configs;
using System.Runtime;
using System.Windows.Forms;
using System.Diagnostics;
using System.Text.RegularExpressions;

namespace DortaNia
{
	/// <summary>
	/// Utilities
	/// </summary>
	[ComVisible(false)]
	public static class CUtilities
	{
		private static bool m_init;

		/// <summary>
		/// errorhandler() - default errorhandler for all transactions
		/// </summary>
		/// <param name="exception"></param>
		public static void errorhandler(Exception exception)
		{
			string message = exception.Message;


			//remove all full file paths from the exception text
			string logException = FormatExceptionToString(exception);
			// The log is written from the full exception, so the log keeps the paths that the
			// path-stripped text drops.
			if (CGlobal.pdmpLogging != null)
				log(100, exception);

			//user aborted we not shwo message box!!!
			if (exception is UserAbortedException)
			{
				return;
			}

			//Display Error Messag to User
			string logMessage = message;
			// Before initApplication has created the interaction provider, a plain message box is
			// used instead; its caption comes from xplmApp when it exists, otherwise it is left
			// empty.
			if (CGlobal.UiProvider == null)
			{
				MessageBox.Show(logMessage, CGlobal.xplmApp != null ? CGlobal.xplmApp.GetMessage("0020") : string.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			else
			{
				CGlobal.UiProvider.ShowError(logMessage);
			}
		}

		private static string FormatExceptionToString(Exception ex)
		{
			//just to be shure we do not fail while analyze error message 
			try
			{
				StringBuilder sb = new StringBuilder();

				//split every line
				var exList = ex.ToString().Split((Environment.NewLine).ToCharArray());

				//define pattern for file name with path
				string pattern = @"((?:[a-zA-Z]\:){0,1}(?:[\\/][\w.]+){1,})";
				//for every line we will check if this is a exception for a file
				foreach (var exLine in exList)
				{
					string curLine = exLine;
					//check for file path
					Match resultMatch = Regex.Match(curLine, pattern, RegexOptions.IgnoreCase);
					//path found
					if (resultMatch.Success == true)
					{
						string fileName = "";
						try
						{
							//extract file name
							fileName = Path.GetFileName(resultMatch.Value);
						}
						catch (Exception)
						{
							//Not .net Path-Class should be compatble, but who knows?
							try
							{
								IXPlmUtilities utility = new CXPlmUtilitiesClass();
								fileName = utility.GetNameByPath(resultMatch.Value);
							}
							catch (Exception)
							{
								//eihter file path not extractable or name not extractable , give up!
							}
						}

						//replace path+file name
						curLine = curLine.Replace(resultMatch.Value, fileName);
					}

					//add to error message
					sb.Append(curLine);
				}
				return sb.ToString();
			}
			catch (Exception errorException)
			{
				// A failure while rewriting the text yields only that failure's message, so error
				// handling never throws from here.
				return errorException.Message;
			}
		}

		/// <summary>
		/// initApplication() - Init common application objects (e.g. XplmApp , etc. that are only allowed to be initialized once!)
		/// </summary>
		/// <returns></returns>
		public static bool initApplication()
		{
			bool ret = false;
			try
			{
				CXPlmClassFactory cxplmCF;
				cxplmCF = new CXPlmClassFactory();

				//Create xplmApp-Object - IXPlmApplication is a singleton bound to the XPlmApplication instance
				if (CGlobal.xplmApp == null)
					CGlobal.xplmApp = cxplmCF.Create();

				//Create pdmpConnector
				if (CGlobal.swpdmConnector == null)
					CGlobal.swpdmConnector = new PDMPConnector.CPDMPConnector();

				//Create SolidWorks-CAD Connector Object
				if (CGlobal.xplmCAD == null)
					CGlobal.xplmCAD = new CSolidWorksPCBConnector();

				//Create SWPDM-Object
				if (CGlobal.xplmSwPdm == null)
					CGlobal.xplmSwPdm = new CSWPDMConnector();

				//Create the PCB connector
				if (CGlobal.pcbConnector == null)
					CGlobal.pcbConnector = new GarleVo.CGarleVo();

				//initialise only if not already done for this assembly entry point
				if (m_init == false)
				{
					//Init logging
					CGlobal.pdmpLogging = new XPlmComLog.LogManager();
					// Logging is created first so that logMethodStart and every later log call can
					// read pdmpLogging.Enabled.
					initXPlmComLog(CGlobal.pdmpLogging);

					logMethodStart(1);

					//init ParentWindowHandle
					CGlobal.ParentWindowHandle = System.Diagnostics.Process.GetCurrentProcess().MainWindowHandle.ToInt32();

					//init ressource provider
					CGlobal.ResourceProvider = new GarleVo.FenraTra.XPLMResourceProvider();
					//init interaction provider
					CGlobal.UiProvider = new WinMsgUserInteractionProvider(CGlobal.ResourceProvider, true);

					//Initialize the global configuration manager - wrap IXPLmApplication
					//set the config provider from vault config
					SWPDMConfigManager.Init(ConfigProviderFactory.GetVaultConfigProvider(CGlobal.xplmSwPdm), false);


					// The flag is set only after every step succeeded; if one throws, the next
					// call repeats the whole block.
					m_init = true;

					logMethodEnd(1);

				}
				ret = true;
			}
			catch (Exception m_ex)
			{
				errorhandler(m_ex);
			}
			return ret;
		}

		/// <summary>
		/// releaseApplication() Release all created appplication related global objects
		/// </summary>
		/// <returns></returns>
		public static bool releaseApplication()
		{
			bool ret = false;
			try
			{
				logMethodStart(1);

				//destroy xplm application object
				CXPlmClassFactory cxplmCF;
				cxplmCF = new CXPlmClassFactory();
				// The factory's Destroy runs before the references are cleared; the CAD, vault and
				// PCB connectors are only dropped, not released explicitly.
				cxplmCF.Destroy();

				//release SWPCB server readonly-connection
				IntegrationLogic.disconnect();

				CGlobal.xplmCAD = null;
				CGlobal.xplmSwPdm = null;
				CGlobal.swpdmConnector = null;
				CGlobal.pcbConnector = null;
				CGlobal.xplmApp = null;

				CGlobal.ResourceProvider = null;
				CGlobal.UiProvider = null;

				// pdmpLogging is kept, so logMethodEnd in the finally block and later log calls
				// still have a logger.
				m_init = false;

				ret = true;
			}
			catch (Exception ex)
			{
				errorhandler(ex);
			}
			finally
			{
				logMethodEnd(1);
			}

			return ret;
		}

		/// <summary>
		/// should be invoked before each "UI Method" (e.g as plugin for the sw plugin) run in the old PDM Packet but has to be invoked from the UI interface in new one.
		/// </summary>
		public static void BeforeModuleRun()
		{
			//nothing to do here anymore.... UI-Interface (plugin) should invoke the equivalent mehtod if needed
		}

		/// <summary>
		/// should be invoked after each "UI Method" (e.g as plugin for the sw plugin) run in the old PDM Packet but has to be invoked from the UI interface in new one.
		/// </summary>
		public static void AfterModuleRun()
		{
			//nothing to do here anymore.... UI-Interface (plugin) should invoke the equivalent mehtod if needed
		}

		/// <summary>
		/// Flat() - Read Document into Collection
		/// flattens document structure into a document collection.
		/// if DocumentMultiList contains an entry of that document it will not be added to DocumentList
		/// </summary>
		/// <remarks></remarks>
		public static void Flat(IXPlmDocument iDocument, IXPlmDocumentCollection DocumentList, CXPlmMultiMapDocumentCollection DocumentMultiList, bool upperCaseKey = false, bool bottomToTopSort = false)
		{
			try
			{
				string itemName = string.Empty;
				//allow singe callings so no previous doc lists are required!
				if (DocumentList == null)
				{
					// A collection created here exists only inside this call and is not returned,
					// so results are visible to the caller only when it passes its own collections
					// in.
					DocumentList = new CXPlmDocumentCollection();
				}
				if (DocumentMultiList == null)
				{
					DocumentMultiList = new CXPlmMultiMapDocumentCollection();
				}
				if (iDocument == null)
				{
					throw new Exception("Passed Document is NullPointer");
				}
				if (iDocument.ParameterList == null)
				{
					throw new Exception("Passed Document for Flat Operation has no ParameterList");
				}

				// The key is lower-cased before the optional upper-casing, so names differing only
				// in case collapse onto one key either way.
				itemName = iDocument.ParameterList.FieldCollection.getItemByName2("ModelFullName").ToLower();
				if (upperCaseKey)
				{
					itemName = itemName.ToUpper();
				}
				//allow "bottom to top" sort order for latest sub-asm/part/... part is added first if root component is added later
				if (bottomToTopSort)
				{
					//adapt child document structure if present!
					if (iDocument.Children != null)
					{
						// The recursion has no depth limit or cycle check; a document that appears
						// among its own descendants would recurse until the stack overflows.
						foreach (CXPlmDocument subDocOut in iDocument.Children)
						{
							// Children are flattened before their parent is added, so in this
							// order sub-documents come ahead of the assemblies that contain them.
							CUtilities.Flat(subDocOut, DocumentList, DocumentMultiList,upperCaseKey,bottomToTopSort);
						}
					}
					//add to list if not already added!
					if (DocumentMultiList.Find(itemName) == null)
					{
						DocumentList.Add(iDocument);
					}
					// The multimap receives every occurrence, duplicates included, while the plain
					// list keeps only the first document seen under each name.
					DocumentMultiList.Add(itemName, iDocument);
				} //add document first then all child documents (overwrites... so last written will "count"
				else
				{
					//add to list if not already added!
					if (DocumentMultiList.Find(itemName) == null)
					{
						DocumentList.Add(iDocument);
					}
					DocumentMultiList.Add(itemName, iDocument);
					//adapt child document structure if present!
					if (iDocument.Children != null)
					{
						foreach (CXPlmDocument subDocOut in iDocument.Children)
						{
							CUtilities.Flat(subDocOut, DocumentList, DocumentMultiList,upperCaseKey,bottomToTopSort);
						}
					}
				}
			}
			catch (Exception ex)
			{
				// Any failure, including a null document or parameter list, is reported to the
				// user here and not rethrown, so callers continue with whatever was collected so
				// far.
				errorhandler(ex);
			}
		}

		/// <summary>
		/// get file details from PDm
		/// </summary>
		/// <param name="aDocs"></param>
		/// <returns></returns>
		public static IXPlmDocumentCollection getFileDetails(IXPlmDocumentCollection aDocs)
		{
			try
			{
				//Create the Utilities (Connector) object
				IXPlmUtilities cUtility = new CXPlmUtilitiesClass();
				IXPlmDocument aDocument = null;
				IXPlmDocument resultDoc =null;
				//Generate Parameter List	
				aDocument = new CXPlmDocument();
				aDocument.ParameterList = cUtility.GetXmlParameterList(CGlobal.transactionXmlFile, "getFileDetails", null);

				foreach (CXPlmDocument aDoc in aDocs)
				{
					CXPlmDocument subDoc = new CXPlmDocument();
					// Each input document gets its own "getFileDetail" request, all gathered as
					// children of one "getFileDetails" call so a single PDM round trip serves the
					// whole collection.
					subDoc.ParameterList = cUtility.GetXmlParameterList(CGlobal.transactionXmlFile, "getFileDetail", aDoc);

					//prüfen ob bereits Kinder vorhanden sind

					if (aDocument.Children as IXPlmDocumentCollection == null)
					{
						aDocument.Children = new CXPlmDocumentCollection();
					}
					aDocument.Children.Add(subDoc);
				}

				resultDoc = CGlobal.InvokePDM(aDocument);
				if (resultDoc == null)
				{
					// A null PDM answer returns null instead of an empty collection, so callers
					// must check for null.
					return null;
				}
				//retrun the file collection
				return resultDoc.Children;
			}
			catch (Exception)
			{
				throw;
			}
		}

		/// <summary>
		/// get Local Check-out State from document
		/// </summary>
		/// <param name="aDoc"></param>
		/// <returns></returns>
		public static bool isCheckedOut(IXPlmDocument aDoc)
		{
			try
			{
				// Starts as true, so a null document, an empty or null details result, or an
				// IsLocked value that is empty or not a boolean all report the file as checked
				// out.
				bool foundIsLocked =true; //per Default logisch wird der State geholt wird !!!

				if (aDoc != null)
				{
					//Speichere die Files in der Collection

					//ask for file details
					IXPlmDocumentCollection aDocs = new CXPlmDocumentCollection();
					CXPlmDocumentCollection aDocument1 = new CXPlmDocumentCollection();
					IXPlmDocument aDocument2 = new CXPlmDocument();
					string strLocked =null;
					bool foundLock =false;

					//fill document collection
					aDocument1.Add(aDoc);

					//ask for file details
					aDocs = CUtilities.getFileDetails(aDocument1);

					if (aDocs !=null && (aDocs.Count > 0))
					{
						//Suche in den Details nach der gewünschten FileInfo:
						strLocked = aDocs[1].ParameterList.FieldCollection.getItemByName2("IsLocked");

						// Only a parseable "true" or "false" overrides the default; bool.TryParse
						// ignores case, so "True" and "TRUE" are accepted as well.
						if (!(string.IsNullOrEmpty(strLocked)) && bool.TryParse(strLocked, out foundLock))
						{
							foundIsLocked = foundLock;
						}
					}



				}
				return foundIsLocked;
			}
			catch (Exception)
			{
				throw;
			}
		}





#region XPlmComLogg

		private static void initXPlmComLog(XPlmComLog.LogManager m_comLog)
		{
			// An already enabled logger is left as it is, so reinitialising does not create a
			// second log.
			if (m_comLog.Enabled)
			{
				return;
			}
			CXPlmUtilities util = new CXPlmUtilities();
			util.ReadXmlConfigurationFiles();
			string enabled = util.GetProperty("EnablePDMPLogging");
			string loglevel = util.GetProperty("PDMPLogLevel");
			string logfile = util.GetProperty("PDMPLogFile");
			string includeDate = util.GetProperty("PDMPLogIncludeDate");
			string logtype = util.GetProperty("PDMPLogType");

			bool enableLogging = false;
			if (!string.IsNullOrEmpty(enabled))
			{
				if (enabled.ToLower() == "true")
				{
					enableLogging = true;
				}
			}
			if (enableLogging)
			{
				if (string.IsNullOrEmpty(logfile))
				{
					// Logging stays disabled without a log file even when EnablePDMPLogging is
					// "true".
					return;
				}
				if (string.IsNullOrEmpty(logtype))
				{
					logtype = "SharedXMLAppendLog"; //Append
				}
				int logLevel = 0;
				if (!string.IsNullOrEmpty(loglevel))
				{
					// A non-numeric PDMPLogLevel makes Convert.ToInt32 throw, which aborts
					// initApplication.
					logLevel = Convert.ToInt32(loglevel);
				}

				CalroTec.IFieldCollection fieldCollection = new CalroTec.CFieldCollection();
				fieldCollection.AddField("File", logfile);
				fieldCollection.AddField("Type", logtype);
				fieldCollection.AddField("LogLevel", logLevel);
				fieldCollection.AddField("IncludeDate", includeDate);
				fieldCollection.AddField("Title", Assembly.GetExecutingAssembly().FullName);

				//register a customized tag
				m_comLog.RegisterName(CGlobal.LOG_TAG, CGlobal.LOG_TAG);
				//create log
				m_comLog.Create(fieldCollection);
			}
		}

		public static void logStart()
		{
			if (CGlobal.pdmpLogging.Enabled == false)
			{
				return;
			}
			// Frame 1 is the caller, so the logged name is the method that called this helper, not
			// the helper itself.
			var method = new StackTrace().GetFrame(1).GetMethod();
			CGlobal.pdmpLogging.Enter(CGlobal.LOG_TAG, 50, method.Name);
		}

		public static void logMethodStart(int level = 1)
		{
			if (CGlobal.pdmpLogging.Enabled == false)
			{
				return;
			}
			var method = new StackTrace().GetFrame(1).GetMethod();
			CGlobal.pdmpLogging.Enter(CGlobal.LOG_TAG, level, method.Name);
		}

		public static void logEnd()
		{
			if (CGlobal.pdmpLogging.Enabled == false)
			{
				return;
			}

			var method = new StackTrace().GetFrame(1).GetMethod();
			CGlobal.pdmpLogging.Leave(CGlobal.LOG_TAG, 50);
		}

		public static void logMethodEnd(int level = 1)
		{
			if (CGlobal.pdmpLogging.Enabled == false)
			{
				return;
			}
			var method = new StackTrace().GetFrame(1).GetMethod();
			CGlobal.pdmpLogging.Leave(CGlobal.LOG_TAG, level);
		}

		public static void log(int level, string message, bool ignoreLogEnabled = false)
		{
			if ((CGlobal.pdmpLogging.Enabled == true) || ignoreLogEnabled)
			{
				var method = new StackTrace().GetFrame(1).GetMethod();
				CGlobal.pdmpLogging.WriteInfo(CGlobal.LOG_TAG, level, method.Name + ": " + message);
			}
		}

		public static void log(int level, IXPlmDocument doc)
		{
			if (CGlobal.pdmpLogging.Enabled == true)
			{
				var method = new StackTrace().GetFrame(1).GetMethod();
				CGlobal.pdmpLogging.WriteXPlmDocument(CGlobal.LOG_TAG, level, doc, 10, true);
			}
		}

		public static void log(int level, IParameterList parameterList)
		{
			if (CGlobal.pdmpLogging.Enabled == true)
			{
				var method = new StackTrace().GetFrame(1).GetMethod();
				CGlobal.pdmpLogging.WriteParameterList(CGlobal.LOG_TAG, level, parameterList, true);
			}
		}

		public static void log(int level, Exception ex)
		{
			if (CGlobal.pdmpLogging.Enabled == true)
			{
				var method = new StackTrace().GetFrame(1).GetMethod();
				CGlobal.pdmpLogging.WriteError(CGlobal.LOG_TAG, level, ex.ToString());
			}
		}


#endregion

		/// <summary>
		/// Inits a connector method call with necessary header information
		/// </summary>
		/// <param name="methodName">the name of the method</param>
		/// <param name="parameters">field name/value pairs</param>
		/// <returns>a parameter list to use for the connector call</returns>
		public static CXPlmDocument InitConnectorMethodCall(string methodName, params string[] parameters)
		{
			// Names and values come in pairs; an odd count is rejected, and a null or empty array
			// adds only the header.
			if (parameters != null && parameters.Length > 0 && parameters.Length % 2 != 0)
				throw new System.ArgumentException("Wrong number of arguments for InitConnectorMethodCall ");

			CXPlmDocument aDoc = new CXPlmDocument();
			aDoc.ParameterList = new CParameterList();


			if (aDoc.ParameterList.StructureCollection == null)
			{
				aDoc.ParameterList.StructureCollection = new CStructureCollection();
			}

			CalroTec.CStructure aStructure = new CalroTec.CStructure();
			// Every call carries an "XPlmHeader" structure whose "functionmodule" field names the
			// connector method to invoke.
			aStructure.Name = "XPlmHeader";
			if (aStructure.FieldCollection == null)
			{
				aStructure.FieldCollection = new CFieldCollection();
			}
			aStructure.FieldCollection.AddField("functionmodule", methodName);
			aDoc.ParameterList.StructureCollection.Add(aStructure);
			if (aDoc.ParameterList.FieldCollection == null)
			{
				aDoc.ParameterList.FieldCollection = new CFieldCollection();
			}
			//iterate through the name/value pairs
			if (parameters != null)
			{
				for (int cParam = 0; cParam < parameters.Length; cParam = cParam + 2)
				{
					aDoc.ParameterList.FieldCollection.AddField(parameters[cParam], parameters[cParam + 1]);
				}
			}
			return aDoc;
		}
	}
}
