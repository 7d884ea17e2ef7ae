/*
 * Expands {...} placeholders in strings using a context that maps names to objects. EvaluateRule
 * finds each brace group and hands it to EvaluateRuleExpression. That method returns a whole
 * context value for a bare name, or for object.property fetches the value through
 * IFieldValueGetter. The value's text replaces the group. Static helpers split a rule into object,
 * property and qualifier parts and format those parts back into a rule.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace SolidworksPCBCommon.Rules
{
    public class RuleEvaluator
    {
        /// <summary>
        /// Matches braces with no braces inside. Group 1 is the text between them, e.g.
        /// "{PART.Name}" gives "PART.Name".
        /// </summary>
        public static readonly string VARIABLE_PATTERN = "\\{([^{}]+)\\}";
        public static string RULE_PROJECT = "PROJECT";
        public static string RULE_OUTPUT = "OUTPUT";
        public static string RULE_FILE = "FILE";
        public static string RULE_FOLDER = "FOLDER";
        public static string RULE_PART = "PART";
        public static string RULE_VARIANT = "VARIANT";

        /// <summary>
        /// Keys are tried in the dictionary's enumeration order.
        /// </summary>
        Dictionary<string, object> context;

        public RuleEvaluator(Dictionary<string, object> context)
        {
            this.context = context;
        }

        /// <summary>
        /// Assumes valid rule
        /// </summary>
        /// <param name="expression"></param>
        /// <returns></returns>
        public static string GetObjectFromRule(string expression)
        {
            // ParseRule returns three parts, so this gives the object name: "{PART.Name}" yields
            // "PART" and "{Name}" yields "".
            var parsed_rule = ParseRule(expression);
            if (parsed_rule.Length != 0)
            {
                return parsed_rule[0];
            }
            return expression;
        }

        private static string ParseVarAndQualifierFromRule(string variable, out string qualifier)
        {
            // "Name:upper" gives "Name" with qualifier "upper". With two or more colons the
            // qualifier stays "" and only the first piece is kept, so "a:b:c" gives "a".
            var vars = variable.Split(':');
            qualifier = "";
            if (vars.Length == 2)
            {
                qualifier = vars[1];
            }

            return vars[0];
        }

        // Parse rule into object.property:qualifier, assuming valid rule. Throws if the rule contains more than one '.'
        public static string[] ParseRule(string expression)
        {
            if(expression.StartsWith("{"))
            {
                // Trim strips every leading and trailing brace, but only when the expression
                // starts with one.
                expression = expression.Trim(new char[] { '{', '}' });
            }
            // "PART.Name:upper" gives ["PART","Name:upper"] and finally {"PART","Name","upper"}.
            // Split never returns zero pieces, so the one-piece branch covers every rule without a
            // dot.
            var parts_of_rule = expression.Split('.');
            var object_name = "";
            var variable = "";
            if (parts_of_rule.Length > 2)
            {
                throw new ArgumentException("Cannot parse rule. Expression contains more then one '.'");
            }
            else if (parts_of_rule.Length == 2)
            {
                object_name = parts_of_rule[0];
                variable = parts_of_rule[1];
            } 
            else if (parts_of_rule.Length == 1)
            {
                variable = parts_of_rule[0];
            }

            string qualifier = "";
            variable = ParseVarAndQualifierFromRule(variable, out qualifier);

            return new string[] { object_name, variable, qualifier};
        }

        // properties with qualifier if qualifier != ""
        public static string FormatVarWithQualifier(string variable, string qualifier)
        {
            StringBuilder result = new StringBuilder();
            result.Append(variable);
            // Only a non-empty qualifier adds ":qualifier". E.g. FormatRule("PART","Name","upper")
            // gives "{PART.Name:upper}".
            if (!qualifier.IsEmpty())
            {
                result.Append(":").Append(qualifier);
            }
            return result.ToString();
        }
        //Format to string with object name, property name and optionally property qualifier 
        // followed by return formated rule enclosed by {...} when addBrackets is true
        public static string FormatRule(string objectC, string variable, string qualifier, bool addBrackets = true)
        {
            StringBuilder result = new StringBuilder();
            if (addBrackets) result.Append("{");
            if (!objectC.IsEmpty()) result.Append(objectC).Append(".");
            result.Append(FormatVarWithQualifier(variable, qualifier));
            if (addBrackets) result.Append("}");
            return result.ToString();
        }
        public object EvaluateRuleExpression(Match match, bool throwExceptionIfEmptyField = false)
        {
            var expr = match.Groups[1].Value;
            foreach (var it in context)
            {
                var key = it.Key;
                
                // Appending "." stops key "PART" from matching "PARTS.x". The first key that
                // matches wins.
                if (expr.StartsWith(key + "."))
                {
                    // (objectC.)?property(:qualifier)?
                    var parsed = ParseRule(expr);
                    string property = parsed[1];
                    // Re-attaches the qualifier, so the getter receives "Name:upper" rather than
                    // just "Name".
                    if (!parsed[2].IsEmpty()) property = property + ":" + parsed[2];

                    IFieldValueGetter obj = it.Value as IFieldValueGetter;
                    if (obj != null)
                    {
                        // A null value is rendered as "" by EvaluateRule unless
                        // throwExceptionIfEmptyField is set.
                        var depData = obj.GetFieldValue(it.Key, property);
                        if (throwExceptionIfEmptyField && depData == null)
                        {
                            throw new IntegrationException(string.Format("EvaluateRuleExpression: value of the field {0} from object {1} is null", property, it.Key));
                        }
                        return depData;
                    }
                    else
                        throw new ArgumentException(string.Format("EvaluateRuleExpression: do not know how to expand property {0} from {1} context", property, it.Key));
                }
                else if (expr == key)
                {
                    // A bare key returns the context object itself, and EvaluateRule then uses its
                    // ToString.
                    return it.Value;
                }
            }
            // A placeholder that matches no key throws rather than being left in the text.
            throw new ArgumentException(string.Format("EvaluateRuleExpression: do not know how to expand expression '{0}'.", expr));
        }

        /// <summary>
        /// Evaluate every {...} rule found in the string using the rule context of the integration object
        /// </summary>
        /// <param name="integrationObject"></param>
        /// <param name="rule"></param>
        /// <returns></returns>
        public static string EvaluateRule(BaseIntegrationObject integrationObject, string rule, bool throwExceptionIfEmptyField = false)
        {
            // Builds a new evaluator over the object's rule context for each call.
            RuleEvaluator evaluator = new RuleEvaluator(integrationObject.GetRuleContext());
            return evaluator.EvaluateRule(rule, throwExceptionIfEmptyField);
        }

        public string EvaluateRule(string s, bool throwExceptionIfEmptyField= false)
        {
            // Null, empty or whitespace input is returned unchanged.
            if (string.IsNullOrWhiteSpace(s)) return s;
            var variables = new Regex(RuleEvaluator.VARIABLE_PATTERN, RegexOptions.Compiled | RegexOptions.Singleline | RegexOptions.IgnorePatternWhitespace);
            // With context {"PROJECT": p}, "{PROJECT.Name}_v1" becomes p's Name field followed by
            // "_v1". Text outside braces is kept as it is.
            return variables.Replace(s, match => EvaluateRuleExpression(match, throwExceptionIfEmptyField)?.ToString() ?? "");
        }
    }
}
