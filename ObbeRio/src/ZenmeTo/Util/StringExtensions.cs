/*
 * String checks in which null, empty and whitespace-only strings all count as empty, plus a
 * substring test that ignores case.
 */
using System;
using System.Linq;

namespace ZenmeTo.Util
{
    public static class StringExtensions
    {
        public static bool IsEmpty(this string input)
        {
            return String.IsNullOrWhiteSpace(input);
        }

        public static bool IsNotEmpty(this string input)
        {
            return !input.IsEmpty();
        }

        public static bool CaseInsensitiveContains(this string input, string value)
        {
            // Uppercases both strings with the current culture, so a null input or value throws
            // NullReferenceException.
            return input.ToUpper().Contains(value.ToUpper());
        }

    }
}
