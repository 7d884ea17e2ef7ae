using DXP;
using System.Runtime.InteropServices;

namespace CSharpPlugin
{
    public interface IPluginFactory
    {
        object InvokePluginFactory(IClient a);
    }

    [ClassInterface(ClassInterfaceType.None)]
    public class PluginFactory : IPluginFactory
    {
        public object InvokePluginFactory(IClient a)
        {
            // The module is created with the name "evtetec", which is passed to the ServerModule
            // base together with the host client.
            return new PluginServerModule(a, "evtetec");
        }
    }
}
