/*
 * Turns bare web addresses in a string into HTML anchor links, and declares object-type and
 * parking-provider enums. ConvertLinksToHref runs the FindURLs pattern once over the input, then
 * rewrites each match from left to right in the same string, tracking how far earlier replacements
 * have moved later positions.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;


namespace ELDANOR.Common
{
    public static class GlobalELDANORVariables
    {
        /// <summary>
        /// A match may not follow '&gt;' and may not be followed by "&lt;/a&gt;", so text that is
        /// already a link is skipped. The last lookahead rejects a match when an unpaired quote
        /// follows it, so URLs inside attribute values stay as they are.
        /// </summary>
        public const string FindURLs = @"((?>(((?<!>)http(s)?://)|((?<!>http(s)?://)www\.)|((?<!>)www\.))([\w+?\.\w+])+([a-zA-Z0-9\~\!\@\#\$\%\^\&amp;\*\(\)_\-\=\+\\\/\?\.\:\;\'\,]*)?)(?!</a>))(?=(?:(href=[^""]*""[^""]*"")*[^""]*)$)";

        public static string ConvertLinksToHref(string str)
        {
            var findURLsRegex = new Regex(FindURLs, RegexOptions.IgnoreCase);
            // With no matches, such as for an empty string, the loop is skipped and the input
            // comes back unchanged.
            var allURLsFoundInString = findURLsRegex.Matches(str);

            var successiveOffset = 0;
            foreach (Match matchedURL in allURLsFoundInString)
            {
                var url4Href = matchedURL.Value;
                if (!url4Href.StartsWith("http://", StringComparison.InvariantCultureIgnoreCase) &&
                    !url4Href.StartsWith("https://", StringComparison.InvariantCultureIgnoreCase))
                {
                    // Only the href gets the scheme; the visible link text keeps the matched form.
                    url4Href = "http://" + url4Href;
                }
                var replaceString = "<a href=\"" + url4Href + "\" target=\"_blank\">" + matchedURL.Value + "</a>";
                str = str.Remove(successiveOffset + matchedURL.Index, matchedURL.Length);
                str = str.Insert(successiveOffset + matchedURL.Index, replaceString);
                successiveOffset = successiveOffset + replaceString.Length - matchedURL.Length;
            }

            return str;
        }
    }

    public enum ObjectTypes
    {
       Employee = 0,
       Student = 1,
       MultipleUser = 2,
       GuestUser = 3,
       Teacher = 4,
       Room = 5,
       Activity = 6,
       Group = 7,
       User = 8,
       Course = 9,
       Parent = 10,
       ComputerAccount = 11,
       UserAccount = 12,
       MultipleUserAccounts = 13,
       GuestAccounts = 14,
    }

    /// <summary>
    /// Each provider carries display text and the license types that allow it. ParkZone and Apcoa
    /// take implicit values 1 and 2.
    /// </summary>
    public enum Parking
    {
        [Description("City Parkering")]
        [EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.CityParking })]
        CityParking = 0,
        [Description("ParkZone Parkering")]
        [EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.ParkZone })]
        ParkZone,
        [Description("APCOA Parkering")]
        [EnumAttributes.AllowedLicenseType(new Licenses.LicenseTypes[] { Licenses.LicenseTypes.APCOA })]
        Apcoa
    }
}
