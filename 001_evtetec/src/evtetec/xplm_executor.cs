/*
 * Runs a macro named by the command's parameter string: xplm_sw_executor makes sure CAddinGlobal
 * is initialized, parses space-separated key=value tokens, takes the script engine from "se" and
 * the macro name from "imod", and calls RunMacro with no input or output parameters; errors from
 * the run are shown through UiProvider.
 */
using System;
using System.Collections.Generic;
using DXP;


using SolidworksPCBCommon.Interfaces;
using SolidworksPCBCommon.Helpers;

using CalroTec;
using SolmeTro;
using evtetec.Helpers;


namespace evtetec
{
    class xplm_integrate_executor
    {
        public void execute(ref string argParameters)
        {
        }
    }

    public class xplm_sw_executor
    {
        public void execute(ref string argParameters)
        {
            string xplmScriptEngine = string.Empty;
            string xplmMacroName = string.Empty;

            if (!CAddinGlobal.Init())
            {
                return;
            }


            Dictionary<string, string> xplmDictParams = getParamsAsDict(argParameters);
            if (xplmDictParams != null)
            {
                if(xplmDictParams.ContainsKey("se"))
                {
                    xplmScriptEngine = xplmDictParams["se"];
                }
                if (xplmDictParams.ContainsKey("imod"))
                {
                    xplmMacroName = xplmDictParams["imod"];
                }
            }
            // Both values are required; a missing key, an empty value or a failed parse ends the
            // command silently.
            if ((xplmScriptEngine.Length <= 0) || (xplmMacroName.Length <= 0))
                return;

            try
            {
                IParameterList inParams = null;
                IParameterList outParams = null;
                CAddinGlobal.xplmUtil.RunMacro(xplmScriptEngine, xplmMacroName, ref inParams, ref outParams);
            }
            catch (Exception objException)
            {
                CAddinGlobal.UiProvider.ShowError(objException);
            }
        }

        private Dictionary<string, string> getParamsAsDict(string argParams)
        {
            try
            {
                Dictionary<string, string> dict = new Dictionary<string, string>();

                // Example: "se=VBScript imod=Main" gives {se: VBScript, imod: Main}; a bare token
                // such as "flag" maps to an empty string.
                string[] paramTokens = argParams.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (string token in paramTokens)
                {
                    // For "a=b=c" only b is kept as the value; if a key repeats, its first value
                    // wins.
                    string[] keyValue = token.Split(new char[] { '=' }, StringSplitOptions.RemoveEmptyEntries);
                    if (!dict.ContainsKey(keyValue[0]))
                    {
                        string value = string.Empty;
                        if (keyValue.Length > 1)
                        {
                            value = keyValue[1];
                        }

                        dict.Add(keyValue[0], value);
                    }
                }

                return dict;
            }
            catch (Exception)
            {
                // Any exception, such as a null string or a token of only '=' characters that
                // leaves the split empty, discards the whole dictionary.
                return null;
            }
        }
    }
}
