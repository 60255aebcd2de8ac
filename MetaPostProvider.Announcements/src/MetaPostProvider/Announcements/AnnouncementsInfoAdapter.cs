/*
 * Maps fields in both directions between the blog-style Item and DotNetNuke's AnnouncementInfo.
 * The provider uses it for every save and read.
 */
using System;
using System.Web;

using DotNetNuke;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;

using DotNetNuke.Modules.Announcements;
using DotNetNuke.Services.Localization;

namespace MetaPostProvider.Announcements
{
    public class AnnouncementsInfoAdapter
    {
        /// <summary>
        /// Only module id, item id, title, description, creator, created date and publish date are
        /// written. When used for an update, the created date and creator are therefore replaced
        /// with the current time and the editing user.
        /// </summary>
        public static void FillAnnouncementInfo(ref AnnouncementInfo announcementInfo, DordeTra.Item item, int moduleId, UserInfo userInfo)
        {
            announcementInfo.ModuleId = moduleId;
            announcementInfo.ItemId = Convert.ToInt32(item.ItemId);
            announcementInfo.Title = HttpUtility.HtmlDecode(item.Title);
            // The content is HTML-encoded on save, and ExtractAnnouncementInfo decodes it on read.
            announcementInfo.Description = HttpUtility.HtmlEncode(item.Content);

            announcementInfo.CreatedDate = DateTime.Now;
            announcementInfo.CreatedByUser = userInfo.UserID;
            
            DateTime publishDate;
            // DateTime.MinValue means no start date was given, so the current time is used with
            // its time of day. Any other value is converted to local time and cut to midnight, so
            // a local 14:30 becomes 00:00 of the same day.
            if (item.StartDate == DateTime.MinValue) { publishDate = DateTime.Now; }
            else { publishDate = item.StartDate.ToLocalTime().Date; }
            announcementInfo.PublishDate = publishDate;
        }

        public static DordeTra.Item ExtractAnnouncementInfo(AnnouncementInfo info, int portalId)
        {
            DordeTra.Item currentEntry = new DordeTra.Item();

            currentEntry.ItemId = info.ItemId;
            currentEntry.Title = info.Title;
            currentEntry.Content = HttpUtility.HtmlDecode(info.Description);
            currentEntry.DateCreated = info.CreatedDate;
            
            UserController userController = new UserController();
            // The creator's display name becomes AuthorId, or an empty string if no user is found
            // for that portal and id.
            UserInfo user = userController.GetUser(portalId, info.CreatedByUser);
            if (user == null) { currentEntry.AuthorId = string.Empty; }
            else { currentEntry.AuthorId = user.DisplayName; }

            currentEntry.StartDate = info.PublishDate;

            return currentEntry;
        }
    }
}
