using System;
using System.Runtime.InteropServices;

namespace CalroTec
{
    /// <summary>
    /// Represents the  FENRATRA ParameterList Object.
    /// </summary>
    [Guid("6E3472B3-EF1C-4EB5-B6D0-F753CC7E0B0E")]
    public interface IParameterList
    {
        /// <summary>
        /// Gets or sets the  FENRATRA FieldCollection in the ParameterList.
        /// </summary>
        IFieldCollection FieldCollection { get; set; }

        /// <summary>
        /// Gets or sets the  FENRATRA StructureCollection in the ParameterList.
        /// </summary>
        IStructureCollection StructureCollection { get; set; }

        /// <summary>
        /// This method serializes the contents of the ParameterList and returns the result as a string in XML format
        /// </summary>
        /// <returns>
        /// Returns a string representing the contents of ParameterList object
        /// </returns>
        string toXMLString();

        /// <summary>
        /// A shortcut for looking up a field by name in FieldCollection.
        /// </summary>
        IField getFieldFromFieldCollection(string fieldName);
    }
}
