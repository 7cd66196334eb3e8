/*
 * Normalizes user-entered text. SaftTrim trims, passing null and empty through unchanged, and
 * FormatSessionID splits an ID into space-separated groups of three characters, counted from the
 * right.
 */
using System;
using System.Text.RegularExpressions;

namespace ContactTechnicalSupport.CommonHelp
{
    public class StringFormat
    {
        public static string SaftTrim(string text)
        {
            if (string.IsNullOrEmpty(text))
            {
                return text;
            }
            else
            {
                return text.Trim();
            }
        }

        public static string FormatSessionID(string sessionID)
        {
            if (string.IsNullOrEmpty(sessionID) || string.IsNullOrEmpty(sessionID.Trim()))
            {
                return sessionID;
            }

            // Two spaces of padding let the short leftmost group match as well: "12345678" becomes
            // "12 345 678", where without them it would come out as "12345 678".
            string tmpID = "  " + sessionID;

            tmpID = Regex.Replace(tmpID, ".{3}", "$0 ", RegexOptions.RightToLeft);

            return tmpID.Trim();
        }
    }
}
