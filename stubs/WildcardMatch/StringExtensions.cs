// Stands for the WildcardMatch library (StringExtensions.WildcardMatch), which is not served:
// written from 003_Dwg2Ugm's calls, pattern.WildcardMatch(input, ignoreCase).
using System.Text.RegularExpressions;

namespace WildcardMatch
{
    public static class StringExtensions
    {
        /// <summary>
        /// True when the whole input matches the pattern, where '*' stands for any run of
        /// characters (also none) and '?' for exactly one; every other character stands for itself.
        /// The pattern is turned into a regular expression anchored at both ends.
        /// </summary>
        public static bool WildcardMatch(this string pattern, string input, bool ignoreCase = false)
        {
            if (pattern == null || input == null)
            {
                return false;
            }
            string regex = "^" + Regex.Escape(pattern).Replace(@"\*", ".*").Replace(@"\?", ".") + "$";
            RegexOptions options = RegexOptions.Singleline | RegexOptions.CultureInvariant;
            if (ignoreCase)
            {
                options |= RegexOptions.IgnoreCase;
            }
            return Regex.IsMatch(input, regex, options);
        }
    }
}
