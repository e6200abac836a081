using System.Text.RegularExpressions;

namespace Teldatra.CadLib
{
    /// <summary>
    /// A file-name pattern ("Plan.*", "Snap*.zip") as a regular expression: '*' stands for any
    /// run of characters, '?' for one character, and the whole name must match.
    /// </summary>
    public class Wildcard : Regex
    {
        public Wildcard(string pattern) : this(pattern, RegexOptions.None)
        {
        }

        public Wildcard(string pattern, RegexOptions options) : base(WildcardToRegex(pattern), options)
        {
        }

        private static string WildcardToRegex(string pattern)
        {
            return "^" + Regex.Escape(pattern).Replace(@"\*", ".*").Replace(@"\?", ".") + "$";
        }
    }
}
