// Stand-in for DotNetNuke's pages (tabs) (DNN, the host program, is not in this project): read from
// the Tabs table.
using System.Collections;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Tabs
{
    public class TabInfo
    {
        public int TabID = Null.NullInteger;
        public int PortalID;
        public string TabName;
        public int ParentId = Null.NullInteger;
        public bool IsDeleted;
    }

    public class TabController
    {
        private const string TabSql = "SELECT TabID, PortalID, TabName, ParentId, IsDeleted FROM {databaseOwner}{objectQualifier}Tabs WHERE PortalID = @p0";

        /// <summary>
        /// The portal's pages, deleted ones too.
        /// </summary>
        public ArrayList GetTabs(int portalId)
        {
            return new ArrayList(CBO.FillCollection<TabInfo>(DataProvider.Instance().Query(TabSql + " ORDER BY TabID", portalId)));
        }

        public TabInfo GetTab(int tabId, int portalId, bool ignoreCache)
        {
            return CBO.FillObject<TabInfo>(DataProvider.Instance().Query(TabSql + " AND TabID = @p1", portalId, tabId));
        }
    }
}
