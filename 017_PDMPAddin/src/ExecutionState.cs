/*
 * Declares an internal enum with three named execution states.
 */
using System.Windows.Forms;
using PDMPAddin;
namespace PDMPAddin
{
    /// <summary>
    /// Members take the implicit values 0, 1 and 2 in declaration order.
    /// </summary>
    enum ExecutionState
    {
        StartCadAndRun,
        Run,
        NotApplicable
    }
}
