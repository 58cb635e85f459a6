/*
 * Tests strings for content; hasText is the exact negation of isEmpty, so null, "" and "  " lack
 * text.
 */
namespace nativeapi.util
{
    public class StringUtil
    {
        /// <summary>
        /// Whitespace-only counts as empty.
        /// </summary>
        public static bool isEmpty(string text)
        {
            return text == null || text.Trim().Length == 0;
        }

        public static bool hasText(string text)
        {
            return !isEmpty(text);
        }

    }
}
