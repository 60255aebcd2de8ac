// Stand-in for DotNetNuke's security helpers (DNN, the host program, is not in this project): input
// filtering, and the current user kept in the request.
using System;
using System.Text.RegularExpressions;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Security
{
    public class PortalSecurity
    {
        [Flags]
        public enum FilterFlag
        {
            NoMarkup = 1,
            NoScripting = 2
        }

        /// <summary>
        /// The input cleaned as the flags ask: NoScripting drops script elements, event-handler
        /// attributes and javascript: links; NoMarkup drops every tag.
        /// </summary>
        public string InputFilter(string userInput, FilterFlag filterType)
        {
            if (string.IsNullOrEmpty(userInput)) return userInput;
            if ((filterType & FilterFlag.NoScripting) != 0)
                userInput = Regex.Replace(userInput, @"<script\b.*?</script\s*>|(?<=<[^>]*)\bon\w+\s*=|javascript:", string.Empty, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            if ((filterType & FilterFlag.NoMarkup) != 0)
                userInput = HtmlUtils.StripTags(userInput, false);
            return userInput;
        }

        /// <summary>
        /// Whether the current user (as the page sets it) is in one of the ';'-joined roles; a
        /// superuser is in every role.
        /// </summary>
        public static bool IsInRoles(string roles)
        {
            UserInfo user = UserController.GetCurrentUserInfo();
            if (user.IsSuperUser) return true;
            foreach (string role in (roles ?? string.Empty).Split(';'))
            {
                if (role.Length > 0 && user.IsInRole(role)) return true;
            }
            return false;
        }
    }
}
