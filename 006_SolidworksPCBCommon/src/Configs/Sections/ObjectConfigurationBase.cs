/*
 * Base settings shared by file and folder mapping entries, keyed by ModelId, plus the check and
 * toggle for a field rule's mapping direction. After deserialization, PostDeserialize links the
 * Fields collection and each field back to this object. CanChangeRuleMappingDirection relies on
 * that link, because it reads rule.ParentObjectConfig.ModelId to ask the SSA section for the
 * target context. A change is allowed only when the rule text for the new direction holds exactly
 * one variable. Its context must match the target context, and the field must not be ReadOnly or
 * SerGen if the SSA settings list it. No field in this object may already use its name.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using SolidworksPCBCommon.Configs.Attributes;
using SolidworksPCBCommon.Configs.Elements;
using SolidworksPCBCommon.Rules;

namespace SolidworksPCBCommon.Configs.Sections
{
    public class ObjectConfigurationBase : BasicConfigElement
    {
        public MappingObjectType ObjectType { get; protected set; }

        [Configuration("ModelId", IsRequired = true, IsPrimaryKey = true)]
        public string ModelId { get; set; }

        [Configuration("NameRule", IsRequired = false)]
        public string NameRule { get; set; }

        [Configuration("Fields")]
        public FieldsConfiguration Fields { get; set; }

        public void SetFieldsParent()
        {
            // Precondition: Fields must be set. Both the collection and each of its elements
            // receive the back-reference.
            Fields.ParentObjectConfig = this;
            foreach (var field in Fields)
            {
                ((FieldConfiguration)field).ParentObjectConfig = this;
            }
        }

        //Post process - assign ParentObjectConfig for all data which is larger or second level in hierarchy
        public override void PostDeserialize()
        {
            // Parents are linked before the base post-processing runs, so they are already set
            // when it starts.
            SetFieldsParent();
            base.PostDeserialize();
        }

        /// <summary>
        /// Returns true with an empty list when the direction would not change or every check
        /// passes. Returns false with an empty list when rule is null. Otherwise returns false with
        /// one restriction naming the first check that failed.
        /// </summary>
        public bool CanChangeRuleMappingDirection(FieldConfiguration rule, FieldMappingDirection newDirection, SsaConfigurationSection ssaConfig, out List<MappingRestriction> restrictions)
        {
            restrictions = new List<MappingRestriction>();
            if (rule == null)
            {
                return false;
            }

            if (rule.MappingDirection == newDirection)
            {
                return true;
            }

            var ret = false;
            var ruleToCheck = "";
            // Moving to ToPdm checks the Cad side of the rule; moving to FromPdm checks the Pdm
            // side.
            if (newDirection == FieldMappingDirection.ToPdm)
            {
                ruleToCheck = rule.Cad;
            }
            else
            {
                ruleToCheck = rule.Pdm;
            }
            var variableReg = new Regex(RuleEvaluator.VARIABLE_PATTERN, RegexOptions.Compiled | RegexOptions.Singleline | RegexOptions.IgnorePatternWhitespace);
            var matches = variableReg.Matches(ruleToCheck);
            var matchCount = matches.Count;
            // No variable is reported as StaticValue, and several variables as ComplexMapping.
            // Both paths leave ret false.
            if (matchCount == 0)
            {
                restrictions.Add(new MappingRestriction(MappingDirectionRestiction.StaticValue, ruleToCheck));
            }
            else if (matchCount > 1)
            {
                restrictions.Add(new MappingRestriction(MappingDirectionRestiction.ComplexMapping, ruleToCheck));
            }
            else
            {
                // Group 1 of the single match is the variable text. GetObjectFromRule gives its
                // context, and element 1 of ParseRule's result is used as the target field name.
                var variable = matches[0].Groups[1].Value;
                var context = RuleEvaluator.GetObjectFromRule(variable);
                // The ModelId comes from the rule's parent, so SetFieldsParent must have run
                // first. The target context is read from the ToSwPdm or FromSwPdm entry that
                // matches the new direction.
                var targetContext = ssaConfig.GetTargetContext(rule.ParentObjectConfig.ModelId, newDirection);
                if (!context.Equals(targetContext))
                {
                    restrictions.Add(new MappingRestriction(MappingDirectionRestiction.NotAllowedTargetObject, ruleToCheck));
                    return false;
                }

                var targetField = RuleEvaluator.ParseRule(variable)[1];
                var swpdmVariableConfig = ssaConfig.FindVariableConfiguration(context, targetField);
                // A field not listed in the SSA context passes both flag checks. ReadOnly is
                // tested first, so a field flagged both ways reports ReadonlyTarget.
                if (swpdmVariableConfig != null)
                {
                    if (swpdmVariableConfig.ReadOnly)
                    {
                        restrictions.Add(new MappingRestriction(MappingDirectionRestiction.ReadonlyTarget, ruleToCheck));
                        return false;
                    }

                    if (swpdmVariableConfig.SerGen)
                    {
                        restrictions.Add(new MappingRestriction(MappingDirectionRestiction.NotAllowedTargetObject, ruleToCheck));
                        return false;
                    }
                }

                // A field already found here under the target field name would end up mapped
                // twice.
                if (Fields[targetField] != null)
                {
                    restrictions.Add(new MappingRestriction(MappingDirectionRestiction.DuplicatedMapping, ruleToCheck));
                    return false;
                }

                ret = true;
            }

            return ret;
        }

        public bool ChangeRuleMappingDirection(FieldConfiguration rule)
        {
            // Flips between FromPdm and ToPdm without calling CanChangeRuleMappingDirection, and
            // always returns true.
            rule.MappingDirection = rule.MappingDirection == FieldMappingDirection.FromPdm ? FieldMappingDirection.ToPdm : FieldMappingDirection.FromPdm;
            return true;
        }
    }

    /// <summary>
    /// One reason a direction change was refused. Variable holds the whole rule text that was
    /// checked, not just the extracted variable.
    /// </summary>
    public class MappingRestriction
    {
        public MappingDirectionRestiction Restriction
        {
            get;
            set;
        }

        public string Variable
        {
            get;
            set;
        }

        public MappingRestriction()
        {
        }

        public MappingRestriction(MappingDirectionRestiction restriction, string variable)
        {
            Restriction = restriction;
            Variable = variable;
        }
    }

    /// <summary>
    /// Assigned through ObjectType by the FileConfiguration and FolderConfiguration constructors.
    /// </summary>
    public enum MappingObjectType
    {
        File,
        Folder
    }

    /// <summary>
    /// Reasons CanChangeRuleMappingDirection can report. A SerGen target is reported as
    /// NotAllowedTargetObject.
    /// </summary>
    public enum MappingDirectionRestiction
    {
        ComplexMapping
        , ReadonlyTarget
        , NotAllowedTargetObject
        , StaticValue,
        DuplicatedMapping
    }
}
