using System;
using System.Runtime.InteropServices;

namespace CalroTec
{
    /// <summary>
    /// Represents the Paramter list object in the PDMWDocument object used for communication between PDMW and external systems.
    /// </summary>
    [ComVisible(true)]
    [Guid("F0461883-C557-482B-8792-01BC21E1D50A")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IXPlmDocument
    {

        /// <summary>
        /// Contains  FENRATRA structured data in the paramter list for the Document
        /// </summary>
        IParameterList ParameterList { get; set; }

        /// <summary>The child documents.</summary>
        IXPlmDocumentCollection Children { get; set; }

        /// <summary>The parent document, or null.</summary>
        IXPlmDocument Father { get; set; }

        /// <summary>The document and all its descendants, parents first.</summary>
        IXPlmDocumentCollection Flat();
    }
}
