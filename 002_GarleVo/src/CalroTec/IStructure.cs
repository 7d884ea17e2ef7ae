using System;
using System.Runtime.InteropServices;

namespace CalroTec
{
    /// <summary>
    /// Represents a structure in the  FENRATRA Structure Collection
    /// </summary>
    [Guid("985CEDC1-0627-46EC-983A-FEC57540F3BF")]
    public interface IStructure
    {
        /// <summary>
        ///Name of the  FENRATRA Structure object present in the collection.
        /// </summary>
        string Name { get; set; }
        /// <summary>
        /// return the  FENRATRA FieldCollection in the  FENRATRA Structure.
        /// </summary>
        IFieldCollection FieldCollection { get; set; }

        /// <summary>
        /// Returns the specific field from the structure
        /// </summary>
        /// <param name=”fieldName”>
        /// name of the field in the structure.
        /// </param>
        /// <returns>
        /// PDMP field object
        /// </returns>
        IField getFieldByName(string fieldName);

        /// <summary>Adds a field to the structure.</summary>
        void Add(IField pVal);

        /// <summary>Adds every field of a collection to the structure.</summary>
        void Add2(IFieldCollection pFieldCollection);

        /// <summary>Deep copy of the structure.</summary>
        IStructure clone();


    }
}
