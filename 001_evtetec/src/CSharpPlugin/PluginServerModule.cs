/*
 * Hooks the plug-in into the DXP host as a server module that exposes one command,
 * ExecuteXplmModule, which hands its parameter string to a new xplm_sw_executor on each call.
 */
using DXP;
using System.Runtime.InteropServices;

namespace CSharpPlugin
{
    [ClassInterface(ClassInterfaceType.AutoDispatch)]
    public class PluginServerModule : ServerModule
    {
        public PluginServerModule(IClient argClient, string argModuleName)
            : base(argClient, argModuleName)
        { }
        protected override void InitializeCommands()
        {
            CommandLauncher.RegisterCommand("ExecuteXplmModule", Command_ExecuteXplmModule, null);
        }

        private void Command_ExecuteIntegrateModule(IServerDocumentView argView, ref string argParameters)
        {
            argParameters = "";
        }

        private void Command_ExecuteXplmModule(IServerDocumentView argView, ref string argParameters)
        {
            evtetec.xplm_sw_executor xplmSw = new evtetec.xplm_sw_executor();
            xplmSw.execute(ref argParameters);
        }

        /// <summary>
        /// Returning null means this module never builds a document instance for any kind or file
        /// name.
        /// </summary>
        protected override IServerDocument NewDocumentInstance(string kind, string fileName)
        {
            return null;
        }
    }
}
