/*
 * Resolves message text by resource id through the application's global message lookup, and
 * formats it with optional arguments, falling back to a placeholder naming the key when the lookup
 * returns null.
 */
using System.Runtime.InteropServices;
using SolidworksPCBCommon.Interfaces;

namespace GarleVo.FenraTra
{
    [ComVisible(false)]
    public class XPLMResourceProvider : IResourceProvider
    {
        public string GetString(string resourceId)
        {
            return CXPlmGlobal.fenratraApp.GetMessage(resourceId);
        }

        public string GetString(string key, params object[] args)
        {
            var s = GetString(key);
            if (s == null)
            {
                // Placeholder slots are appended so the Format call below still shows the
                // arguments, e.g. key "K" with two args gives "[Not Found Resource key]: K, arg0 =
                // {0}, arg1 = {1}".
                s = $"[Not Found Resource key]: {key}";
                for (int i = 0; args != null && i < args.Length; i++)
                {
                    s += $", arg{i} = {{{i}}}";
                }
            }

            if (args == null || args.Length == 0)
                return s;
            return string.Format(s, args);
        }
    }
}
