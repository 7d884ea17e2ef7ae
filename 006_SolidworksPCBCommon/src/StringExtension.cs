/*
 * Extension helpers for strings: formatting shorthand, null-aware case-insensitive equality, and a
 * blank test.
 */
using System;

namespace SolidworksPCBCommon
{
    public static class StringExtension
    {
        public static string FormatWith(this string source, params object[] args)
        {
            return String.Format(source, args);
        }

        public static bool EqualsWith(this string actual, string expected)
        {
            // Either side being null gives false, even when both are null.
            if (actual == null || expected == null)
            {
                return false;
            }

            return String.Equals(actual, expected, StringComparison.InvariantCultureIgnoreCase);
        }

        public static bool IsEmpty(this string str)
        {
            return String.IsNullOrWhiteSpace(str);
        }
    }
}
