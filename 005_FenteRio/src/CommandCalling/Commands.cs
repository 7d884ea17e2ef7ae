/*
 * Declares an empty command class in the CommandCalling namespace.
 */
using Autodesk.AutoCAD.EditorInput;
using System.Linq.Expressions;

namespace CommandCalling
{
    public class Commands
    {
    }
}
