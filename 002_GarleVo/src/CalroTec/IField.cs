using System;
using System.Runtime.InteropServices;

namespace CalroTec
{
    /// <summary>
    /// Represents a FENRATRA field
    /// </summary>
    [Guid("89C905ED-4C21-4719-A7D2-507D041D96A0")]
    public interface IField
    {
        /// <summary>
        /// Returns or sets the name of  FENRATRA field object.
        /// </summary>
        string Name { get; set; }

        /// <summary>
        /// Returns or sets the Value of the Field
        /// </summary>
         object Value  { get; set; }
        /// <summary>
        /// This method converts the value to a string
        /// </summary>
        /// <returns>
        /// returns the string value of the Field
        /// </returns>
        string toString();

        /// <summary>
        /// The string value of the field, used as an alternative to toString.
        /// </summary>
        string StringValue { get; }

        /// <summary>Copy of the field (name, value and attributes).</summary>
        IField clone();

        /// <summary>The field's attributes, as fields; null where it has none.</summary>
        IFieldCollection Attributes { get; set; }

        /// <summary>The field in the XML form of a parameter list.</summary>
        string toXMLString();


    }
}
