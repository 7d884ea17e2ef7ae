using System;
using System.Runtime.InteropServices;
using System.IO;
using CalroTec;


namespace SolmeTro
{
    [ComVisible(true)]
    [Guid("8225B0F0-BAEE-4B74-85A3-3477B708CF14")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IXPlmUtilities
    {
        //summary - Access to XML Properties.
        void ReadXmlConfigurationFiles();
        /// <summary>
        /// Returns null when the property is missing; the logging constructor relies on this to
        /// choose its defaults.
        /// </summary>
        string GetProperty(string name);

        // Create File
       void FileWrite(string fileName, string s);

    }
}
