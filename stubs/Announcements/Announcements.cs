// Stand-in for the DNN Announcements module (third-party, not in this project): the members that
// MetaPostProvider.Announcements calls, over the Announcements table of
// Announcements.SqlDataProvider.
using System;
using System.Collections;

using DotNetNuke.Common.Utilities;

namespace DotNetNuke.Modules.Announcements
{
    public class AnnouncementInfo
    {
        public int ItemId;
        public int ModuleId;
        public int CreatedByUser;
        public DateTime CreatedDate;
        public string Title;
        public string ImageSource;
        public string Url;
        public string Description;
        public int ViewOrder;
        public DateTime PublishDate;
        public DateTime ExpireDate;
    }

    public class AnnouncementsController
    {
        /// <summary>
        /// The module's announcements, newest first; a start or end date other than the null date
        /// limits their publish dates.
        /// </summary>
        public ArrayList GetAnnouncements(int moduleId, DateTime startDate, DateTime endDate)
        {
            return new ArrayList(CBO.FillCollection<AnnouncementInfo>(DataProvider.Instance().GetAnnouncements(moduleId, startDate, endDate)));
        }

        public AnnouncementInfo GetAnnouncement(int itemId, int moduleId)
        {
            return CBO.FillObject<AnnouncementInfo>(DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetAnnouncement", itemId, moduleId));
        }

        public void UpdateAnnouncement(AnnouncementInfo info)
        {
            DotNetNuke.Data.DataProvider.Instance().ExecuteNonQuery("UpdateAnnouncement", info.ItemId, info.ModuleId, info.CreatedByUser, info.CreatedDate, info.Title,
                info.ImageSource, info.Url, info.Description, info.ViewOrder, info.PublishDate, info.ExpireDate);
        }

        public void DeleteAnnouncement(int moduleId, int itemId)
        {
            DotNetNuke.Data.DataProvider.Instance().ExecuteNonQuery("DeleteAnnouncement", moduleId, itemId);
        }
    }

    /// <summary>
    /// The module's own data provider.
    /// </summary>
    public class DataProvider
    {
        private static DataProvider _provider = new DataProvider();

        public static DataProvider Instance()
        {
            return _provider;
        }

        public System.Data.IDataReader GetAnnouncements(int moduleId, DateTime startDate, DateTime endDate)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetAnnouncements", moduleId,
                startDate == Null.NullDate ? (object)null : startDate, endDate == Null.NullDate ? (object)null : endDate);
        }

        public int Add(int moduleId, int createdByUser, DateTime createdDate, string title, string imageSource, string url, string description, int viewOrder, DateTime publishDate, DateTime expireDate)
        {
            return Convert.ToInt32(DotNetNuke.Data.DataProvider.Instance().ExecuteScalar("AddAnnouncement", moduleId, createdByUser, createdDate, title, imageSource, url, description, viewOrder, publishDate,
                expireDate == Null.NullDate ? (object)null : expireDate));
        }
    }
}
