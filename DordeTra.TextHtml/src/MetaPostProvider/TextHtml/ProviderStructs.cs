/*
 * Nests one public struct with public fields for a title, module id, desktop HTML and summary,
 * creator id and creation time.
 */
#region Using Directives

using System;

#endregion

namespace MetaPostProvider.TextHtml
{
    public class ProviderStructs
    {
        /// <summary>
        /// As a struct, each assignment copies all six fields.
        /// </summary>
        public struct HtmlInfoStruct
        {
            public string Title;
            public int ModuleId;
            public string DesktopHtml;
            public string DesktopSummary;
            public int CreatedByUser;
            public DateTime CreatedDate;
        }
    }
}
