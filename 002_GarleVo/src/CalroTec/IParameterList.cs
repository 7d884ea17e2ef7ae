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

        /// <summary>Gets or sets the tables of the ParameterList.</summary>
        ITableCollection TableCollection { get; set; }

        /// <summary>Readable form of the ParameterList.</summary>
        string toString();

        /// <summary>The field of that name in the structure of that name.</summary>
        IField getFieldFromStructureCollection(string fieldName, string structureName);

        /// <summary>The table of that name, or null.</summary>
        ITable getTable(string Name);

        /// <summary>The structure of that name, or null.</summary>
        IStructure getStructure(string Name);

        /// <summary>Deep copy of the ParameterList.</summary>
        IParameterList clone();
    }
}
