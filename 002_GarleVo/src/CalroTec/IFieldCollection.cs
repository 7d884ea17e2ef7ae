using System;
using System.Collections.Generic;
using System.Collections;
using System.Runtime.InteropServices;


namespace CalroTec
{
    [Guid("9471ACCC-40B5-422F-921C-9CFCF7F49686")]
    public interface IFieldCollection : IEnumerable
    {
       /// <summary>
       /// Redeclared with new so that COM clients see an enumerator member on this interface.
       /// </summary>
       new IEnumerator GetEnumerator();
        /// <summary>
        /// Returns a  IField from the collection with the specified name.
        /// </summary>
        /// <param name=”Name”>
        /// The name of the field to be returned.
        /// </param>
        /// <returns>
        /// Returns the field with matching name from  FENRATRA collection
        /// </returns>
        IField getItemByName(string Name);

        /// <summary>
        /// Returns the value of the Field with the specified Name in string format
        /// </summary>
        /// <param name=”Name”>
        /// The name of the field to be returned.
        /// </param>
        /// <returns>
        /// Returns the value in string format with matching name from FENRATRA collection
        /// </returns>

        string getItemByName2(string Name);

        /// <summary>
        /// Add a field to the field collection object
        /// </summary>
        /// <param name="Name">
        /// Name of the field that needs to be added to the field collection
        /// </param>
        /// <param name="Value">
        /// value of the field that needs to be added to the field collection
        /// </param>
        void AddField(string Name, object Value = null);

        /// <summary>
        /// returns the number of fields in the field collection object
        /// </summary>
        int Count { get;}

        /// <summary>Adds a field.</summary>
        void Add(IField pVal);

        /// <summary>The field at the 1-based index n.</summary>
        IField this[int n] { get; }

        /// <summary>Readable form of the fields.</summary>
        string toString();

        /// <summary>Sets every field of pData here: the first field of the same name takes its value, else a copy is added.</summary>
        void Update(IFieldCollection pData);

        /// <summary>Sets one field here as Update does.</summary>
        void Update2(IField pData);

        /// <summary>Adds every field of pFieldCollection.</summary>
        void Add2(IFieldCollection pFieldCollection);

        /// <summary>Removes every field of that name.</summary>
        void RemoveByName(string Name);

        /// <summary>Deep copy of the collection.</summary>
        IFieldCollection clone();
    }
}
