/*
 * Looks up user-facing messages through CAddinGlobal.xplmUtil, which is read at each call, so
 * lookups work only once Init has assigned it.
 */
using SolmeTro;
using SolidworksPCBCommon.Interfaces;

namespace evtetec.Helpers
{
    public class XPLMResourceProvider : IResourceProvider
    {
        public string GetString(string resourceId)
        {
            return CAddinGlobal.xplmUtil.GetMessage(resourceId);
        }
        public string GetString(string key, params object[] args)
        {
            string strFormat = GetString(key);
            if (strFormat == null)
            {
                // Example: key K with two args gives "[Not Found Resource key]: K, arg0 = {0},
                // arg1 = {1}", which the final Format then fills with the args.
                strFormat = $"[Not Found Resource key]: {key}";
                for (int i = 0; i < args?.Length; i++)
                {
                    strFormat += string.Format(", arg{0} = {{{1}}}", i, i);
                }
            }
            return (args == null || args.Length == 0) ? strFormat : string.Format(strFormat, args);
        }
    }
}
