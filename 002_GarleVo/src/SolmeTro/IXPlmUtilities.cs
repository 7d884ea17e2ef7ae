/*
 * Imports a COM utility interface offering configuration property lookup, file writing, path and
 * name helpers, loading parameter lists from XML, macro execution, process launch and value
 * encryption. CPDMPLogging uses three of its members: it calls ReadXmlConfigurationFiles, then
 * GetProperty for its settings, and FileWrite for every record.
 */
using System;
using System.Runtime.InteropServices;
using System.IO;
using CalroTec;


namespace SolmeTro
{
    [ComVisible(true), ComImport]
    [Guid("8225B0F0-BAEE-4B74-85A3-3477B708CF14")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IXPlmUtilities
    {
        //summary - Access to XML Properties.
        void ReadXmlConfigurationFiles();
        /// <summary>
        /// CPDMPLogging treats a null result as an unset property and falls back to its own
        /// defaults.
        /// </summary>
        string GetProperty(string name);

        // Create File
       void FileWrite(string fileName, string s);

        // ComImport lets C# callers pass the ref arguments below with or without "ref".
        string GetMessage(string id);
        string GetEnv(string name);
        IParameterList GetXmlParameterList(string xmlFile, string aliasName, object pDocument = null);
        IParameterList GetXmlParameterListFromXMLString(string xml, string aliasName, ref object pDocument);
        IParameterList GetXmlParameterListFromXMLString2(string xml, string aliasName, ref object pDocument);
        void RunMacro(string progId, string methodName, ref IParameterList pInput, ref IParameterList pOutput);
        void RunMacro2(string progId, string methodName, ref IXPlmDocument pInput, ref IXPlmDocument pOutput);
        string GetNameByPath(string path);
        string GetPathByFullname(string fullName);
        string GetExtension(string fileName);
        string RemoveExtension(string fileName);
        bool FileExist2(string fileName);
        bool FileAccess(string fileName, int mode);
        string GetFileStamp(string fileName);
        string GetFileStamp2(string fileName);
        void Exec(string commandLine, int windowStyle);
        /// <summary>
        /// An overload of Exec that takes an SWPdmExecType in place of the integer window style.
        /// </summary>
        void Exec(string commandLine, SWPdmExecType execType);
        string CreateGuid();
        IField Encrypt(string name, string value);
        string EncryptLogon2(string name, string value);

    }
}
