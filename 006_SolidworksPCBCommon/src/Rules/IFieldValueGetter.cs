using System.Runtime.InteropServices;

namespace SolidworksPCBCommon.Rules
{
    /// <summary>
    /// Lets rules read named fields from a model.
    /// Supplies a field value from a named context when rule expressions are evaluated.
    /// </summary>
    [ComVisible(false)]
    public interface IFieldValueGetter
    {
        /// <summary>
        /// Gets field of the current model in the given scope/context
        /// </summary>
        /// <param name="context"></param>
        /// <param name="field"></param>
        /// <returns></returns>
        object GetFieldValue(string context, string field);
    }
}
