using System;
using System.Collections.Generic;
using System.Collections;
using System.Runtime.InteropServices;

namespace CalroTec
{
    /// <summary>
    /// A named collection of IStructure objects; COM clients enumerate it through the redeclared
    /// GetEnumerator.
    /// </summary>
    [Guid("21951CA3-780D-4E47-9904-2B7BEC1DF422")]
    public interface IStructureCollection: IEnumerable
    {
       /// <summary>
       /// Hides IEnumerable.GetEnumerator so that the member is exposed on this interface itself.
       /// </summary>
       new IEnumerator GetEnumerator();
        /// <summary>
        /// add a structure  to StructureCollection
        /// </summary>
        /// <param name=”pVal”>
        /// Structure that needs to be added to the structure collection
        /// </param>

        void Add(IStructure pVal);
        /// <summary>
        /// retrieve a structure object from structure collection based on specified name
        /// </summary>
        /// <param name=”Name”>
        /// name of the structure that needs to be retrieved from the structure collection
        /// </param>
        /// <returns>
        /// Returns matching structure object.
        /// </returns>
        IStructure getItemByName(string Name);
        /// <summary>
        /// number of structure elements present in the structure collection
        /// </summary>
        int Count { get; }

        /// <summary>The structure at the 1-based index n.</summary>
        IStructure this[int n] { get; }

        /// <summary>Adds every structure of another collection.</summary>
        void Add2(IStructureCollection pStructureCollection);

        /// <summary>Readable form of the structures.</summary>
        string toString();

        /// <summary>Removes every structure of that name.</summary>
        void RemoveByName(string Name);

        /// <summary>Deep copy of the collection.</summary>
        IStructureCollection clone();
    }
}
