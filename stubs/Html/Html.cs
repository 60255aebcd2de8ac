// Stand-in for DNN's Text/HTML module (not in this project): the members that DordeTra.TextHtml
// calls, over the versioned HtmlText table of Html.SqlDataProvider.
using System;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
using DotNetNuke.Entities.Users;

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
        /// Saved by the current user: over a stored version that is not yet published in place;
        /// else (published, or no version yet) as a new version, keeping at most maxVersions of the
        /// module's.
        /// </summary>
        public void UpdateHtmlText(HtmlTextInfo info, int maxVersions)
        {
            HtmlTextInfo stored = GetHtmlText(info.ModuleID, info.ItemID);
            int userId = UserController.GetCurrentUserInfo().UserID;
            if (stored == null || stored.IsPublished)
                DataProvider.Instance().ExecuteNonQuery("AddHtmlText", info.ModuleID, info.Content, info.StateID, info.IsPublished, userId, maxVersions);
            else
                DataProvider.Instance().ExecuteNonQuery("UpdateHtmlText", info.ItemID, info.Content, info.StateID, info.IsPublished, userId);
        }
    }
}
