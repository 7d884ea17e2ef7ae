using System;
using System.Runtime.InteropServices;
using SolmeTro;
using CalroTec;
using SolidworksPCBCommon.Interfaces;
using SolidworksPCBCommon.Helpers;

namespace GarleVo.FenraTra
{
	/// <summary>
	/// Process-wide state shared by every connector instance: logger, UI and resource providers,
	/// and the PLM application object.
	/// </summary>
	[ComVisible(false)]
	public static class CXPlmGlobal
	{
        private static ILog _logger;
        private static bool _initialized;

        public static CXPlmComApplication fenratraApp;

        public static IUserInteractionProvider UiProvider;
        public static IResourceProvider ResourceProvider;

		public static ILog Logger
		{
			get
			{
				return _logger;
			}
		}
        /// <summary>
        /// Initializes the fenraTra Data Exchanger
        /// </summary>
        /// <param name="interactiveMode">Flag is "False" for non-interactive launching of the plugin, wer displaying any errors or message boxes are prohibited.</param>
        /// <returns><see cref="true"/>Initialization was successful,<see cref="false"/>Initialization Failed</returns>
        public static bool Init(bool interactiveMode = true)
        {
            // Only a successful run sets _initialized; after a failure every later call tries the
            // whole setup again.
            if (_initialized)
            {
                return true;
            }
            try
            {
                // The logger is kept across failed attempts, so a retry reuses the same instance.
                if (_logger == null)
                {
                    _logger = new FenraTraLog();
                }
                ResourceProvider = new XPLMResourceProvider();
                UiProvider = new WinMsgUserInteractionProvider(ResourceProvider, interactiveMode);

                // The factory class is created directly; no COM registration is needed.
                var fenraTraFactory = new CXPlmClassFactory();
                fenratraApp = fenraTraFactory.Create();
                _initialized = true;
            }
            catch (Exception ex)
            {
                _initialized = false;
                // UiProvider may still be null if creating the resource provider threw; errors are
                // then swallowed and only the false result reports them.
                UiProvider?.ShowError(ex);
            }
            return _initialized;
        }
    }
}
