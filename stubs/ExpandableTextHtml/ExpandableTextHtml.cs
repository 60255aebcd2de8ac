// Stand-in for the ExpandableTextHtml module (third-party, not in this project): the members that
// DordeTra.ExpandableTextHtml calls, over the ICG_ETH_ExpandableTextHtmlc table of
// ExpandableTextHtml.SqlDataProvider.
using System;
using System.Collections.Generic;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace ICG.Modules.ExpandableTextHtml.Components
{
    /// <summary>
    /// One expandable item of a module: a title that opens onto its body.
    /// </summary>
    public class ExpandableTextHtmlInfo
    {
        public int ItemId;
        public int ModuleId;
        public string Title;
        public string Body;
        public bool IsExpanded;
        public int SortOrder;
        public DateTime LastUpdated;
    }

    public class ExpandableTextHtmlController
    {
        /// <summary>
        /// The module's items in their sort order (the only order DordeTra.ExpandableTextHtml asks for:
        /// an empty orderBy).
        /// </summary>
        public List<ExpandableTextHtmlInfo> GetExpandableTextHtmls(int moduleId, string orderBy)
        {
            return CBO.FillCollection<ExpandableTextHtmlInfo>(DataProvider.Instance().ExecuteReader("ICG_ETH_GetExpandableTextHtmls", moduleId));
        }

        public ExpandableTextHtmlInfo GetExpandableTextHtml(int moduleId, int itemId)
        {
            return CBO.FillObject<ExpandableTextHtmlInfo>(DataProvider.Instance().ExecuteReader("ICG_ETH_GetExpandableTextHtml", moduleId, itemId));
        }

        public int AddExpandableTextHtml(ExpandableTextHtmlInfo info)
        {
            return Convert.ToInt32(DataProvider.Instance().ExecuteScalar("ICG_ETH_AddExpandableTextHtml", info.ModuleId, info.Title, info.Body, info.IsExpanded, info.SortOrder, info.LastUpdated));
        }

        public void UpdateExpandableTextHtml(ExpandableTextHtmlInfo info)
        {
            DataProvider.Instance().ExecuteNonQuery("ICG_ETH_UpdateExpandableTextHtml", info.ItemId, info.ModuleId, info.Title, info.Body, info.IsExpanded, info.SortOrder, info.LastUpdated);
        }

        public void DeleteExpandableTextHtml(int moduleId, int itemId)
        {
            DataProvider.Instance().ExecuteNonQuery("ICG_ETH_DeleteExpandableTextHtml", moduleId, itemId);
        }
    }
}
