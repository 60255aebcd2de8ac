// Stand-in for the DNN Forum module (third-party, not in this project): its settings, permissions,
// word filter, links and notification mail as DordeTra.Forum calls them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;

using DotNetNuke.Common;
using DotNetNuke.Data;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Services.Mail;

namespace DotNetNuke.Modules.Forum
{
    /// <summary>
    /// A forum module's settings: the module settings of the same names (True/False, numbers).
    /// </summary>
    public class Config
    {
        public int ModuleID;
        public bool MailNotification;
        public bool EnableEditEmails;
        public bool AggregatedForums;
        public bool DisableHTMLPosting;
        public bool EnableBadWordFilter;
        public bool FilterSubject;
        /// <summary>
        /// The sender of the forum's mail; unset, the portal administrator's address.
        /// </summary>
        public string AutomatedEmailAddress = string.Empty;
        /// <summary>
        /// Minutes from the server's time to the forum's displayed time.
        /// </summary>
        public int TimeZoneOffset;

        public static Config GetForumConfig(int moduleId)
        {
            Config config = new Config();
            Hashtable settings = PortalSettings.GetModuleSettings(moduleId);
            foreach (FieldInfo field in typeof(Config).GetFields())
            {
                if (settings[field.Name] != null) field.SetValue(config, Convert.ChangeType(settings[field.Name], field.FieldType));
            }
            config.ModuleID = moduleId;
            return config;
        }
    }

    /// <summary>
    /// A user's rights in a forum, from the forum's permissions (see Forum.SqlDataProvider): a
    /// moderator, and a superuser, has every right.
    /// </summary>
    public class ModuleSecurity
    {
        private int _forumId;
        private int _userId;

        public ModuleSecurity(int moduleId, int tabId, int forumId, int userId)
        {
            _forumId = forumId;
            _userId = userId;
        }

        private bool Has(int permissionId)
        {
            return Convert.ToInt32(DataProvider.Instance().ExecuteScalar("Forum_HasPermission", _userId, _forumId, permissionId)) > 0;
        }

        public bool IsAllowedToStartRestrictedThread()
        {
            return Has(2);
        }

        public bool IsAllowedToPostRestrictedReply()
        {
            return Has(3);
        }

        public bool IsForumModerator()
        {
            return Has(4);
        }

        public bool IsUnmoderated()
        {
            return Has(5);
        }
    }

    public class WordFilterController
    {
        /// <summary>
        /// The text with each filtered word (whole words, any case) replaced.
        /// </summary>
        public string FilterBadWord(string text)
        {
            using (IDataReader reader = DataProvider.Instance().ExecuteReader("Forum_FilterWordsGet"))
            {
                while (reader.Read() && !string.IsNullOrEmpty(text))
                {
                    text = Regex.Replace(text, @"\b" + Regex.Escape(reader.GetString(0)) + @"\b", reader.GetString(1).Replace("$", "$$"), RegexOptions.IgnoreCase);
                }
            }
            return text;
        }
    }

    public enum ForumEmailType
    {
        NewThread,
        NewPost,
        EditedPost,
        NewPostInModerationQueue,
        ThreadDeleted,
        ThreadDeletedDone
    }

    public class Utils
    {
        public static string ContainerViewForumLink(int tabId, int forumId, bool noReply)
        {
            return Globals.NavigateURL(tabId, string.Empty, "forumid=" + forumId);
        }

        public static string ContainerViewThreadLink(int tabId, int forumId, int threadId)
        {
            return Globals.NavigateURL(tabId, string.Empty, "forumid=" + forumId, "threadid=" + threadId);
        }

        public static string ContainerViewPostLink(int tabId, int forumId, int threadId, int postId)
        {
            return Globals.NavigateURL(tabId, string.Empty, "forumid=" + forumId, "threadid=" + threadId, "postid=" + postId) + "#" + postId;
        }

        public static string ContainerPostToModerateLink(int tabId, int forumId, int moduleId)
        {
            return Globals.NavigateURL(tabId, "PostModerate", "mid=" + moduleId, "forumid=" + forumId);
        }

        public static string MySettingsLink(int tabId, int moduleId)
        {
            return Globals.NavigateURL(tabId, "MySettings", "mid=" + moduleId);
        }

        /// <summary>
        /// A server time as the forum shows it.
        /// </summary>
        public static DateTime ConvertTimeZone(DateTime date, Config config)
        {
            return date.AddMinutes(config.TimeZoneOffset);
        }

        /// <summary>
        /// The text without its tags, whether plain or HTML-encoded (as post bodies are stored).
        /// </summary>
        public static string StripHTML(string text)
        {
            return string.IsNullOrEmpty(text) ? text : Regex.Replace(text, "<[^>]*>|&lt;.*?&gt;", string.Empty, RegexOptions.Singleline);
        }

        /// <summary>
        /// Mails the post, the link and the notes: a new or edited post to the forum's subscribers
        /// and those who asked for notice of the thread's replies (not the author), a post in the
        /// moderation queue and a done deletion to the forum's moderators, a deletion to the
        /// post's author.
        /// </summary>
        public static void SendForumMail(int postId, string url, ForumEmailType emailType, string notes, Config config, string profileUrl, int portalId)
        {
            PostInfo post = PostInfo.GetPostInfo(postId, portalId);
            ForumInfo forum = new ForumController().GetForum(post.ForumID);
            List<string> recipients = new List<string>();
            if (emailType == ForumEmailType.ThreadDeleted)
            {
                if (post.Author != null) recipients.Add(post.Author.Email);
            }
            else
            {
                bool toModerators = emailType == ForumEmailType.NewPostInModerationQueue || emailType == ForumEmailType.ThreadDeletedDone;
                using (IDataReader reader = toModerators ? DataProvider.Instance().ExecuteReader("Forum_Moderators", forum.ForumID)
                    : DataProvider.Instance().ExecuteReader("Forum_Subscribers", forum.ForumID, post.ThreadID, post.UserID))
                {
                    while (reader.Read()) recipients.Add(reader.GetString(0));
                }
            }
            string from = config.AutomatedEmailAddress;
            if (from.Length == 0) from = new UserController().GetUser(portalId, new PortalSettings(portalId).AdministratorId).Email;
            string subject = "[" + forum.Name + "] " + emailType + ": " + post.Subject;
            string body = "<p>" + HttpUtility.HtmlEncode(notes) + "</p><h3>" + HttpUtility.HtmlEncode(post.Subject) + "</h3>" + HttpUtility.HtmlDecode(post.Body)
                + "<p><a href=\"" + url + "\">" + url + "</a></p><p><a href=\"" + profileUrl + "\">" + profileUrl + "</a></p>";
            foreach (string to in recipients)
            {
                if (!string.IsNullOrEmpty(to))
                    Mail.SendMail(from, to, string.Empty, string.Empty, MailPriority.Normal, subject, MailFormat.Html, Encoding.UTF8, body, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty);
            }
        }
    }
}
