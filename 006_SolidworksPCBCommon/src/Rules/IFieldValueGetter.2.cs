using System.Runtime.InteropServices;

namespace SolidworksPCBCommon.Rules
{
    /// <summary>
    /// Supplies a field value from a named context when rule expressions are evaluated.
    /// </summary>
    [ComVisible(false)]
    public interface IFieldValueGetter
    {
        object GetFieldValue(string context, string field);
    }
}
