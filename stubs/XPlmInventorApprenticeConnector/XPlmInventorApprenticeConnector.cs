// Stand-in for the suite's Inventor Apprentice connector XPlmInventorApprenticeConnector (CInventor / CInventorClass)
// that 010_PDMPInventorScriptengine calls without a running Inventor: it rewrites the references stored in a model
// file of the plain model file form of stubs/ModelFile.
using System;
using System.IO;
using System.Runtime.InteropServices;
using CalroTec;
using XPlmStubs;

namespace XPlmInventorApprenticeConnector
{
    public interface CInventor
    {
        void ReplaceReferencedDocument(string fullName, IFieldCollection replacements);
    }

    [ProgId("XPlmInventorApprenticeConnector.CInventor")]
    public class CInventorClass : CInventor
    {
        /// <summary>Points the model's references to each field's name (old full name or file name) at its value (new full name), and saves the file.</summary>
        public void ReplaceReferencedDocument(string fullName, IFieldCollection replacements)
        {
            if (!File.Exists(fullName)) throw new FileNotFoundException("Cannot open file", fullName);
            if (new FileInfo(fullName).IsReadOnly) throw new IOException("File is read-only: " + fullName);
            var m = ModelFile.Load(fullName);
            int n = 0;
            foreach (IField f in replacements) n += m.ReplaceReference(f.Name, f.StringValue);
            if (n > 0) m.Save();
        }
    }
}
