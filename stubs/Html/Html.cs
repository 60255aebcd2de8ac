// Stand-in for DNN's Text/HTML module (not in this project): the members that part 010 calls, over
// the versioned HtmlText table of Html.SqlDataProvider.
using System;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Modules.Html
{
    /// <summary>
    /// One version of a module's text. WorkflowID is the module's workflow (1: direct publish).
    /// </summary>
    public class HtmlTextInfo
    {
        public int ItemID = Null.NullInteger;
        public int ModuleID;
        public string Content;
        public int StateID;
        public bool IsPublished;
        public int WorkflowID;
        public int CreatedByUserID;
    }

    public class HtmlTextController
    {
        public HtmlTextInfo GetHtmlText(int moduleId, int itemId)
        {
            return CBO.FillObject<HtmlTextInfo>(DataProvider.Instance().ExecuteReader("GetHtmlText", moduleId, itemId));
        }

        /// <summary>
        /// An unpublished text updates its version in place; a published one (or one with no
        /// version yet) becomes a new version, keeping at most maxVersions of the module's.
        /// </summary>
        public void UpdateHtmlText(HtmlTextInfo info, int maxVersions)
        {
            if (info.IsPublished || info.ItemID == Null.NullInteger)
                DataProvider.Instance().ExecuteNonQuery("AddHtmlText", info.ModuleID, info.Content, info.StateID, info.IsPublished, info.CreatedByUserID, maxVersions);
            else
                DataProvider.Instance().ExecuteNonQuery("UpdateHtmlText", info.ItemID, info.Content, info.StateID, info.IsPublished, info.CreatedByUserID);
        }
    }
}
