/*
 * Kinds of problem a configuration check can report.
 */
namespace SolidworksPCBCommon.Configs
{
    public enum ValidationIssue
    {
        NameRuleNotSet,
        MandatoryFieldNotSet,
        CyclicReference
    }
}
