/*
 * Static text helpers: dictionary and list formatting, comma-list parsing, and filtering changed
 * property values. It also covers making names safe for the file system, splitting encoded
 * property names, trimming multi-part extensions, turning wildcards into regular expressions,
 * readable durations, and case-insensitive replacement. The methods are independent of one
 * another, except that CompareDictionaries relies on PropertyComparer to treat null and blank
 * values as equal.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;




namespace SolidworksPCBCommon
{
    public static class StringUtil
    {
        public static string DictionaryToString(Dictionary<string, object> dictionary)
        {
            // Produces "key:value" pairs joined by ", " in the dictionary's enumeration order. A
            // null value throws from ToString.
            return string.Join(", ", dictionary
                .Select(m => m.Key + ":" + m.Value.ToString()).ToArray());
        }

        public static string DictionaryToString(Dictionary<string, string> dictionary)
        {
            return string.Join(", ", dictionary
                .Select(m => m.Key + ":" + m.Value.ToString()).ToArray());
        }

        public static string ListToString<T>(this List<T> list, string separator = ",")
        {
            // A null list gives an empty string. Null elements become empty text, so a, null, b
            // joins to "a,,b".
            if (list == null)
            {
                return string.Empty;
            }

            return string.Join(separator, list);
        }

        public static List<string> StringToList(this string inputString, string separator = ",")
        {
            List<string> result = new List<string>();

            if (string.IsNullOrWhiteSpace(inputString))
            {
                return result;
            }

            // Each character of separator splits on its own, so ", " splits on commas and on
            // spaces. Empty entries are kept: "a,,b" gives "a", "", "b".
            result.AddRange(inputString.Split(separator.ToCharArray()).Select(s => s.Trim()));
            return result;
        }



        public static Dictionary<string, object> CompareDictionaries(Dictionary<string, object> newValues, Dictionary<string, object> currentValues)
        {
            // Keeps the entries of newValues that match no entry of currentValues under
            // PropertyComparer. With current {A:""}, a new {A:null} is dropped as unchanged, while
            // {A:"x"} is kept.
            return newValues.Except(currentValues, new PropertyComparer()).ToDictionary(o => o.Key, o => o.Value);
        }

        public static string MakeValidFileName(this string name)
        {
            string invalidChars = Regex.Escape(new string(Path.GetInvalidFileNameChars()));
            // The first alternative takes trailing dots at the end together with any invalid
            // characters before them; the second takes any run of invalid characters. Each match
            // becomes one underscore, so "a<>b." becomes "a_b_".
            string invalidRegStr = string.Format(@"([{0}]*\.+$)|([{0}]+)", invalidChars);

            return Regex.Replace(name, invalidRegStr, "_").Trim();
        }

        public static string MakeValidPathName(this string name)
        {
            string invalidChars = Regex.Escape(new string(Path.GetInvalidPathChars()));
            // also add / and : because we'll process file name
            invalidChars += ":/";
            string invalidRegStr = string.Format(@"([{0}]*\.+$)|([{0}]+)", invalidChars);

            return Regex.Replace(name, invalidRegStr, "_");
        }

        public static T GetPropertyCodeAndVariable<T>(string propertyName, out string variable, out string language)
        {
            try
            {
                // Splits into at most three parts, prefix:variable:language, and parses the prefix
                // as T. If T has a member X, "X:Title:de" gives X, variable "Title" and language
                // "de".
                string[] ar = propertyName.Split(new char[] { ':' }, 3);
                string prefix = ar[0];
                T propertyCode = (T)System.Enum.Parse(typeof(T), prefix);
                variable = null;
                language = null;
                if (ar.Length > 1 && !string.IsNullOrEmpty(ar[1]))
                {
                    // if we have two items and first one is DescriptionLang, second is Lang without variable name
                    // because we can't userLanguage just follows after prefix
                    if (prefix != "DescriptionLang")
                    {
                        variable = ar[1];
                    }
                    else
                    {
                        language = ar[1];
                    }
                }
                // A third part overrides any language set above, so "DescriptionLang:a:b" ends
                // with language "b" and no variable.
                if (ar.Length > 2 && !string.IsNullOrEmpty(ar[2]))
                {
                    language = ar[2];
                }

                return propertyCode;
            }
            catch (System.Exception)
            {
                // Any failure, such as a null name or a prefix that Enum.Parse rejects, gives
                // default(T) with both outputs null instead of an exception.
                variable = null;
                language = null;
                return default(T);
            }
        }

        public static T GetPropertyCodeAndVariable<T>(string propertyName, out string variable)
        {
            string language;

            return GetPropertyCodeAndVariable<T>(propertyName, out variable, out language);
        }

        public static string GetVariableName(string expression)
        {
            if (string.IsNullOrWhiteSpace(expression))
            {
                return expression;
            }

            // Returns everything after the first dot: "Prop.Title" gives "Title" and "a.b.c" gives
            // "b.c". With no dot, or a dot only at index 0, the input comes back unchanged.
            int dotIndex = expression.IndexOf(".");
            if (dotIndex <= 0)
            {
                return expression;
            }

            return expression.Substring(dotIndex + 1);
        }

        public static string GetFileNameWithoutExtensions(string fileName)
        {
            if (string.IsNullOrWhiteSpace(fileName))
            {
                return fileName;
            }

            fileName = fileName.Trim();
            // Removes at most two extensions: "board.v2.pcbdoc" gives "board", and "a.b.c.d" gives
            // "a.b".
            string retVal = Path.GetFileNameWithoutExtension(fileName);
            if (retVal.Contains("."))
            {
                retVal = Path.GetFileNameWithoutExtension(retVal);
            }

            return retVal;
        }

        /// <summary>
        /// Gets file extension, if fileName contain extra dot we will return the whole tail, 
        /// for instance: c:\1\1.2.3.pcbdoc 
        /// The result will be: .2.3.pcbdoc
        /// </summary>
        /// <param name="stripFirstDot">indicate is return empty string or the rest of string
        /// For instance: .2.3.pcbdoc -> 2.3.pcbdoc </param>
        public static string GetFileExtensions(string fileName, bool stripFirstDot = false)
        {
            if (string.IsNullOrWhiteSpace(fileName))
            {
                return fileName;
            }

            fileName = fileName.Trim();
            string ext, tmp = fileName;

            int pos = fileName.LastIndexOf(".");
            // No dot, or only a leading dot as in ".gitignore", returns "". A single extension is
            // returned with its dot whatever stripFirstDot says.
            if (pos <= 0)
            {
                return "";
            }

            ext = fileName.Substring(pos);
            tmp = fileName.Substring(0, pos);

            // Only the last two dot-separated parts are kept: "board.v2.pcbdoc" gives
            // ".v2.pcbdoc", or "v2.pcbdoc" with stripFirstDot.
            pos = tmp.LastIndexOf(".");
            if (pos <= 0)
            {
                return ext;
            }

            if (stripFirstDot)
            {
                //remove leading dot if exist
                pos++;
            }

            ext = tmp.Substring(pos) + ext;

            return ext;
        }

        /// <summary>
        /// Transforms SOLIDWORKS PDM Professional search rule wildcard string to Regexp
        /// </summary>
        public static string ConvertWildcardToRegexp(string wildcard)
        {
            StringBuilder strSB = new StringBuilder(wildcard);
            // Collapses "?*", "*?" and "**" to a single "*" until none remain, so "a?*b" and
            // "a**b" both become "a*b".
            while (strSB.ToString().IndexOf("?*") != -1)
            {
                strSB.Replace("?*", "*");
            }

            while (strSB.ToString().IndexOf("*?") != -1)
            {
                strSB.Replace("*?", "*");
            }

            while (strSB.ToString().IndexOf("**") != -1)
            {
                strSB.Replace("**", "*");
            }

            if (strSB.ToString().Equals("*"))
            {
                return ".*";
            }
            else
            {
                // Dots are escaped before "*" expands to ".*"; otherwise the new dots would be
                // escaped too. For example, "*.pcb?oc" becomes \b.*\.pcb.oc\b.
                strSB.Replace(".", @"\.");
                strSB.Replace("*", ".*");
                strSB.Replace("?", ".");
                strSB.Insert(0, @"\b");
                strSB.Append(@"\b");
            }
            return strSB.ToString();
        }

        /// <summary>
        /// Formats time in ms to string
        /// </summary>
        public static string FormatTimeInMs(long timeInMs)
        {
            System.TimeSpan t = System.TimeSpan.FromMilliseconds(timeInMs);
            var sb = new StringBuilder();

            // Whole hours come from TotalHours, so days fold in and 25 hours prints as "25 hours".
            // Once a unit is printed, every smaller unit follows even when zero, so 3600000 gives
            // "1 hours 0 minutes 0 seconds 0 Milliseconds " with a trailing space.
            if ((long)t.TotalHours != 0)
            {
                sb.Append((long)t.TotalHours);
                sb.Append(" ");
                sb.Append("hours");
                sb.Append(" ");
            }

            if (t.Minutes != 0 || sb.Length != 0)
            {
                sb.Append(t.Minutes);
                sb.Append(" ");
                sb.Append("minutes");
                sb.Append(" ");
            }

            if (t.Seconds != 0 || sb.Length != 0)
            {
                sb.Append(t.Seconds);
                sb.Append(" ");
                sb.Append("seconds");
                sb.Append(" ");
            }

            if (t.Milliseconds != 0 || sb.Length != 0)
            {
                sb.Append(t.Milliseconds);
                sb.Append(" ");
                sb.Append("Milliseconds");
                sb.Append(" ");
            }


            // Only an input of zero reaches here, and it gives "0 Milliseconds" without a trailing
            // space.
            if (sb.Length == 0)
            {
                sb.Append(0);
                sb.Append(" ");
                sb.Append("Milliseconds");
            }

            return sb.ToString();
        }

        /// <summary>
        /// Replaces string caseInsensitive
        /// </summary>
        public static string ReplaceCaseInsensitive(this string input, string search, string replacement)
        {
            // The search text is escaped, so it matches literally. Each "$" in the replacement is
            // doubled, so it is inserted as text rather than read as a group reference. An empty
            // search matches at every position.
            return Regex.Replace(
                input,
                Regex.Escape(search),
                replacement.Replace("$", "$$"),
                RegexOptions.IgnoreCase
            );
        }
    }

    /// <summary>
    /// We need this comparer because the default comparer is not null-safe: https://stackoverflow.com/questions/32851850/comparing-two-dictionarystring-object-where-object-is-a-string
    /// </summary>
    class PropertyComparer : System.Collections.Generic.EqualityComparer<KeyValuePair<string, object>>
    {
        public override bool Equals(KeyValuePair<string, object> x, KeyValuePair<string, object> y)
        {
            // For equal keys, null on one side equals null or a blank string on the other. All
            // other pairs fall through to default KeyValuePair equality, which compares both key
            // and value.
            if (x.Key == y.Key)
            {
                if (x.Value == null)
                {
                    return (y.Value == null) || (y.Value is string && string.IsNullOrWhiteSpace((string)y.Value));
                }

                if (y.Value == null)
                {
                    return (x.Value is string && string.IsNullOrWhiteSpace((string) x.Value));
                }
            }

            return EqualityComparer<KeyValuePair<string, object>>.Default.Equals(x, y);
        }

        public override int GetHashCode(KeyValuePair<string, object> obj)
        {
            // Hashes by key only, so entries with the same key always reach Equals, where a null
            // value and a blank value can compare equal.
            return obj.Key.GetHashCode();
        }
    }
}
