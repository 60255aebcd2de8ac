/*
 * Groups an item's title, id, HTML text and creation time in one mutable value struct.
 */
using System;

namespace MetaPostProvider.TextHtml
{
    public class ProviderStructs
    {
        public struct HtmlInfoStruct
        {
            public string Title;
            public int Id;
            public string DesktopHtml;
            public DateTime CreatedDate;
        }
    }
}
