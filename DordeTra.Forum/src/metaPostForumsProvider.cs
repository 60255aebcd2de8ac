/*
 * Connects a DotNetNuke forum module to a remote post-editing client through IPublishable. It
 * lists the forums a user may use, returns recent threads or posts, loads one post with quoted
 * thread context, and creates, edits or deletes posts. Every public method that works on a forum
 * passes the result of GetModulesForUser to MetaPostServices.AuthorizeUser, so that list also
 * serves as the permission check. All writes go through the two UpdatePost overloads, which filter
 * the text, add or update the post, reset forum caches and send mail. GetTabId supplies the page
 * id for every link and reads HttpContext.Current, so these methods need a live request.
 */
using System;
using System.Collections.Generic;
using System.Text;
using DotNetNuke.Entities.Modules;
using System.Collections;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Modules.Forum;
using System.Text.RegularExpressions;
using System.Web;
using DotNetNuke.Data;
using DotNetNuke.Security;
using System.Data;

namespace DordeTra
{
    /// <summary>
    /// Provider that maps the publishing interface onto forum controllers. Here a "module level id"
    /// is always a forum id held as a string, and an item id is a forum post id.
    /// </summary>
    public class metaPostForumsProvider : IPublishable
    {
        #region IPublishable Members

        /// <summary>
        /// Friendly name taken from the "Forum" module definition. It is also the key for the
        /// upload paths below and for SetTempInstallUrl.
        /// </summary>
        public string ProviderKey
        {
            get { return MetaPostServices.GetFriendlyNameFromModuleDefinition("Forum"); }
        }

        public string ManifestFilePath
        {
            get { return "/DesktopModules/itcMetaPost/manifests/wlwforum.xml"; }
        }

        public string LocalizationFilePath
        {
            // Base path without a file extension. Every MetaPostServices.GetString call in this
            // class passes it together with the portal's default language.
            get { return @"/DesktopModules/itcMetaPost/App_LocalResources/itcMetaPostForum"; }
        }

        public string ImageUploadPath
        {
            // Derived from ProviderKey, so it follows whatever name the module definition resolves
            // to.
            get { return MetaPostServices.GetProviderImageUploadPath(this.ProviderKey); }
        }

        public string AttachmentUploadPath
        {
            get { return MetaPostServices.GetProviderAttachmentUploadPath(this.ProviderKey); }
        }

        /// <summary>
        /// Builds one entry per forum the user can reach whose page can be found. Each entry has
        /// the forum id as ModuleLevelId and a redirect URL. It throws MetaPostException when
        /// nothing qualifies, so any caller that uses it for authorization also fails for such a
        /// user.
        /// </summary>
        public ModuleInfoStruct[] GetModulesForUser(UserInfo userInfo, PortalSettings portalSettings, string providerKey)
        {
            ForumController fc = new ForumController();
            GroupController grpc = new GroupController();
            UserForumsController usfc = new UserForumsController();
            List<ModuleInfoStruct> retVal = new List<ModuleInfoStruct>();
            List<int> forumIds = new List<int>();
            ForumInfo forum;
            GroupInfo group;
            Hashtable moduleSettings;
            string moduleName;
            ModuleInfoStruct mis;
            int tabId;

            // Open query for forums with security rights for user.
            string sql;

            // Superusers get every active forum in the portal whose ForumType is not 2. Other
            // users get the union of three queries: forums where one of their roles holds
            // permission id 1 to 4, forums where they hold permission id 1 directly, and active
            // public forums that allow public posting.
            if (userInfo.IsSuperUser)
            {
                // The {databaseOwner}{objectQualifier} tokens are placeholders that the DotNetNuke
                // data provider replaces before it runs the query.
                sql = "SELECT DISTINCT f.ForumId "
                    + "FROM         {databaseOwner}{objectQualifier}Forum_Forums f (nolock) "
                    + "	JOIN {databaseOwner}{objectQualifier}Forum_Groups g (nolock) ON f.GroupId = g.GroupId "
                    + "WHERE f.IsActive = 1 "
                    + "	AND f.ForumType <> 2 "
                    + "	AND g.PortalID = " + portalSettings.PortalId.ToString();
            }
            else
            {
                // The user id and portal id are integers, joined into the SQL text as decimal
                // digits.
                sql = "DECLARE @UserId int "
                    + "SELECT @UserId = " + userInfo.UserID
                    + " "
                    + "SELECT DISTINCT fp.forumId "
                    + "FROM         {databaseOwner}{objectQualifier}UserRoles ur (nolock) "
                    + "     JOIN {databaseOwner}{objectQualifier}Forum_ForumPermission fp (nolock) ON fp.RoleId = ur.RoleID "
                    + "     JOIN {databaseOwner}{objectQualifier}Forum_Forums f (nolock) ON fp.ForumId = f.ForumId "
                    + "     JOIN {databaseOwner}{objectQualifier}Forum_Groups g (nolock) ON g.GroupID = f.GroupID "
                    + "WHERE ur.UserId = @UserId "
                    + "	AND fp.PermissionID IN (1,2,3,4) "
                    + "	AND f.IsActive = 1 "
                    + "	AND f.ForumType <> 2 "
                    + "	AND g.PortalID = " + portalSettings.PortalId.ToString() + " "
                    + " "
                    + "UNION  "
                    + "SELECT fp.forumId FROM {databaseOwner}{objectQualifier}Forum_ForumPermission fp (nolock) WHERE fp.PermissionId = 1 AND fp.UserID = @UserId UNION "
                    + "SELECT f.ForumId FROM {databaseOwner}{objectQualifier}Forum_Forums f (nolock) "
                    + "		JOIN {databaseOwner}{objectQualifier}Forum_Groups g (nolock) ON g.GroupID = f.GroupID "
                    + "WHERE f.ForumType <> 2 "
                    + "		AND f.PublicView = 1 "
                    + "		AND f.PublicPosting = 1 "
                    + "		AND f.IsActive = 1 "
                    + "		AND g.PortalID = " + portalSettings.PortalId.ToString() + " "
                    + "";

            }

            // The reader is disposed by the using block; only the first column, the forum id, is
            // read.
            using (IDataReader dr = DataProvider.Instance().ExecuteSQL(sql))
            {
                while (dr.Read())
                {
                    forumIds.Add(dr.GetInt32(0));
                }
            }

            // Loop through list of forums.
            foreach (int forumId in forumIds)
            {
                // Get DN forum and group objects.
                forum = fc.GetForum(forumId);
                // The group is loaded only to supply the middle part of the display name.
                group = grpc.GroupGet(forum.GroupID);

                // Get forum name and module name.                
                moduleSettings = PortalSettings.GetModuleSettings(forum.ModuleID);
                // The module setting "Name" may be missing. In that case it becomes empty, and the
                // display name then starts with " :: ".
                moduleName = moduleSettings["Name"] as string;
                if (moduleName == null)
                    moduleName = string.Empty;

                // Structure data object.
                mis = new ModuleInfoStruct();
                mis.ModuleLevelId = forumId.ToString();
                // Example: module "Support", group "Products", forum "Widgets" gives "Support ::
                // Products :: Widgets". The group and forum names are HTML-decoded first.
                mis.ModuleName = moduleName + " :: " + HttpUtility.HtmlDecode(group.Name) + " :: " + HttpUtility.HtmlDecode(forum.Name);
                // A forum whose tab cannot be resolved (-1) is left out. It is then neither listed
                // nor accepted by AuthorizeUser.
                tabId = GetTabId(forumId.ToString());
                if (tabId != -1)
                {
                    mis.Url = MetaPostServices.GetRedirectUrl(providerKey, tabId);
                    retVal.Add(mis);
                }
            }

            // Throw an exception if there are no results.
            if (retVal.Count == 0)
                throw new MetaPostException("NoModulesForUser", "There is no Forum associated with this user account.  Please enter a user account which has been associated with a Forum.");

            // Sorts list based on module name.
            retVal.Sort(new ModuleInfoStructComparer());

            // Sorted ascending by ModuleName using the culture-aware string comparison in
            // ModuleInfoStructComparer.
            return retVal.ToArray();
        }

        /// <summary>
        /// Authorizes the forum, then reads the forum's cached thread list and turns it into items.
        /// PostsOnly gives one item per thread, built from its last approved post. Any other
        /// request type gives one item per post in each thread, so the result can hold more than
        /// numberOfItems entries. Items are returned newest first.
        /// </summary>
        public Item[] GetRecentItems(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, int numberOfItems, RecentItemsRequestType requestType, string providerKey)
        {
            MetaPostServices.AuthorizeUser(AuthorizationType.RecentPosts, moduleLevelId, this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));
            List<Item> retVal = new List<Item>();
            ForumController fc = new ForumController();
            ThreadController tc = new ThreadController();
            DotNetNuke.Entities.Modules.ModuleController mc = new DotNetNuke.Entities.Modules.ModuleController();
            int tabId;
            // Filled by ThreadListGetCached through ref and not read afterwards.
            int totalRecords = -1;
            int forumId = Convert.ToInt32(moduleLevelId);
            ForumInfo forum = fc.GetForum(forumId);
            ModuleInfo module = mc.GetModule(forum.ModuleID, DotNetNuke.Common.Utilities.Null.NullInteger);
            tabId = GetTabId(forumId.ToString());
            // numberOfItems is passed as the thread limit, so a larger request pulls more threads
            // and, outside PostsOnly, all of their posts.
            List<ThreadInfo> threadInfoList = tc.ThreadListGetCached(module.ModuleID, forumId, numberOfItems, 0, string.Empty, portalSettings.PortalId, ref totalRecords);

            // Okay, this is a bit of overkill, but we're going to get quite a few threads 
            // and posts from which to sort.  In an effort to protect the server, we're 
            // going to limit the number of total threads first and then iterate over 
            // the threads to effectively sort by the post.  It would be very nice if
            // DotNetNuke Forums accepted an orderText option that would let us sort by
            // the post date, but we can't with the current API.
            foreach (ThreadInfo threadInfo in threadInfoList)
            {
                // Threads without a last approved post give no item. Body, creation dates and Link
                // come from the thread, while ItemId and Title come from the last post.
                if (requestType == RecentItemsRequestType.PostsOnly)
                {
                    Item rItem = new Item();                    
                    PostInfo post = threadInfo.LastApprovedPost;                    
                    if (post != null)
                    {
                        rItem.Link = Utils.ContainerViewThreadLink(tabId, forumId, threadInfo.ThreadID);
                        rItem.Content = HttpUtility.HtmlDecode(threadInfo.Body);
                        // DateCreated is shifted into the forum's configured time zone and is the
                        // field that ItemComparer sorts on. StartDate keeps the stored value.
                        rItem.DateCreated = Utils.ConvertTimeZone(threadInfo.CreatedDate, Config.GetForumConfig(threadInfo.ModuleID));
                        rItem.StartDate = threadInfo.CreatedDate;
                        rItem.ItemId = post.PostID;
                        // Appends the thread's total post count; for example, subject "Hello" with
                        // 4 posts gives "Hello (4)".
                        rItem.Title = post.Subject + " (" + threadInfo.TotalPosts + ")";
                        rItem.Permalink = Utils.ContainerViewPostLink(tabId, forumId, threadInfo.ThreadID, post.PostID);
                        retVal.Add(rItem);
                    }
                }
                else
                {
                    // Every post of every fetched thread becomes an item titled "thread subject ::
                    // post subject". No Link is set on these items.
                    PostController pc = new PostController();
                    ArrayList posts = pc.PostGetAllForThread(threadInfo.ThreadID, portalSettings.PortalId);
                    foreach (PostInfo post in posts)
                    {
                        Item tItem = new Item();
                        tItem.Content = HttpUtility.HtmlDecode(post.Body);
                        tItem.DateCreated = Utils.ConvertTimeZone(post.CreatedDate, Config.GetForumConfig(threadInfo.ModuleID));
                        tItem.StartDate = post.CreatedDate;
                        tItem.ItemId = post.PostID;
                        tItem.Title = threadInfo.Subject + " :: " + post.Subject;
                        tItem.Permalink = Utils.ContainerViewPostLink(tabId, forumId, threadInfo.ThreadID, post.PostID);
                        retVal.Add(tItem);
                    }
                }
            }

            // ItemComparer compares y to x, so the newest DateCreated comes first.
            retVal.Sort(new ItemComparer());

            return retVal.ToArray();
        }

        /// <summary>
        /// Loads a post and builds the text the client edits. When the caller wrote the post, the
        /// content is set up to edit it in place. Otherwise it is set up as a reply, with the post
        /// and up to five earlier posts quoted below a marker. UpdatePost later splits on that
        /// marker.
        /// </summary>
        public Item GetItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
        {
            Item retVal = new Item();
            PostController pc = new PostController();
            PostInfo post = pc.PostGet(Convert.ToInt32(itemId), portalSettings.PortalId);
            int tabId;

            if (post == null)
            {
                // A missing post stops the call before authorization, because the forum id is read
                // from the post itself.
                throw new MetaPostException("NoPostAvailable", "There was en error retrieving the Forum entry.  Try closing and restarting the software you're using to edit your Forum post.");
            }

            // The forum comes from the stored post, so the check applies to the forum the post is
            // actually in.
            MetaPostServices.AuthorizeUser(AuthorizationType.RecentPosts, post.ForumID.ToString(), this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));
            tabId = GetTabId(post.ForumID.ToString());

            retVal.Link = Utils.ContainerViewPostLink(tabId, post.ForumID, post.ThreadID, post.PostID);
            string messageRibbon;
            string previousPosts;

            // This id comparison chooses edit mode (the user's own post) or reply mode. The same
            // test, inverted, controls the quoting below.
            if (userInfo.UserID == post.Author.UserID)
            {
                messageRibbon = MetaPostServices.GetString("EditOwnPostMessage", "Remove this line and everything above it to edit your existing post.", this.LocalizationFilePath, portalSettings.DefaultLanguage);
                previousPosts = string.Empty;
            }
            else
            {
                messageRibbon = MetaPostServices.GetString("PreviousPostsMessage", "Previous posts shown for reference.  These previous posts are excluded from your reply.", this.LocalizationFilePath, portalSettings.DefaultLanguage);
                // Reply mode only: a header of the quoted post's subject and author line, drawn
                // between two horizontal rules.
                previousPosts = "<br /><br /><hr style=\"text-align:left;width:300px;\" /><strong>" + post.Subject + "</strong><br />" +
                    this.GetAuthorInfo(post, portalSettings) + "<hr style=\"text-align:left;width:300px;color:#cccccc;height:1px;\" /><br />";
            }

            string styledMessageRibbon = "<p style=\"font-weight:bold\">" + messageRibbon + "</p>";
            // Layout: line break, reply instruction, "<!--more--><!--itcMore-->", ribbon, optional
            // header, decoded body. On the way back, UpdatePost moves everything after
            // "<!--itcMore-->" into ExtendedContent and drops it. If the user deletes down past
            // the marker, ExtendedContent is empty and an existing post is updated. If the marker
            // is kept, a reply is added instead.
            retVal.Content = "<br />"
                + MetaPostServices.GetString("PostReplyInstructions", "Enter reply above this line.", this.LocalizationFilePath, portalSettings.DefaultLanguage)
                + "<!--more--><!--itcMore-->"
                + styledMessageRibbon
                + previousPosts 
                + HttpUtility.HtmlDecode(post.Body);

            // Only in reply mode are earlier posts from the same thread appended for context.
            if (post.Author.UserID != userInfo.UserID)
            {
                // Get all posts for thread.
                ArrayList retList = pc.PostGetAllForThread(post.ThreadID, portalSettings.PortalId);
                List<PostInfo> posts = new List<PostInfo>();
                foreach (PostInfo p in retList)
                {
                    // "Earlier" means a lower PostID, not an earlier date. The post being shown is
                    // excluded because its id is not lower than itself.
                    if (p.PostID < post.PostID)
                        posts.Add(p);
                }

                // Now sort them by date desc.
                posts.Sort(new PostInfoComparer());

                // Now step through from the first and append to retVal.Content.
                int iterator=0;
                foreach (PostInfo p in posts)
                {
                    // The counter rises before the test, so at most five posts are appended. For
                    // example, with 8 earlier posts only the five highest ids are added, highest
                    // first.
                    iterator++;
                    if (iterator > 5)
                        break;

                    retVal.Content = retVal.Content
                        + "<br /><br /><hr style=\"text-align:left;width:300px;\" /><strong>" + p.Subject + "</strong><br />" +
                        this.GetAuthorInfo(p, portalSettings) + "<hr style=\"text-align:left;width:300px;color:#bbbbbb;\" /><br />" + HttpUtility.HtmlDecode(p.Body);
                }
            }

            // As in GetRecentItems, DateCreated uses the forum's time zone and StartDate keeps the
            // stored time. Permalink is left empty for this item.
            retVal.DateCreated = Utils.ConvertTimeZone(post.CreatedDate, Config.GetForumConfig(post.ModuleId));
            retVal.StartDate = post.CreatedDate;
            retVal.ItemId = post.PostID;
            retVal.Title = post.Subject;
            retVal.Permalink = string.Empty;

            return retVal;
        }

        /// <summary>
        /// Takes image references out of the item (the item is passed by ref and may be rewritten),
        /// then creates the post. The saved images are then linked to the returned post id. Returns
        /// the new post id as text.
        /// </summary>
        public string NewItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
        {
            List<string> imageNames = MetaPostServices.GetImageListFromItem(ref item);
            int forumId=Convert.ToInt32(moduleLevelId);
            // "-1" is the value UpdatePost reads as "create a new thread" in the given forum.
            item.ItemId = "-1";
            int postId = this.UpdatePost(item, forumId, userInfo, portalSettings);
            MetaPostServices.SaveItemImages(postId, imageNames, this.ProviderKey, portalSettings, userInfo.UserID);
            return postId.ToString();
        }

        /// <summary>
        /// moduleLevelId is not used; the forum comes from the stored post. Returns true whenever
        /// no exception is thrown. Whether the post is updated or a reply is added depends on
        /// ExtendedContent inside UpdatePost.
        /// </summary>
        public bool EditItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
        {
            List<string> imageNames = MetaPostServices.GetImageListFromItem(ref item);
            int postId = this.UpdatePost(item, userInfo, portalSettings);
            MetaPostServices.SaveItemImages(postId, imageNames, this.ProviderKey, portalSettings, userInfo.UserID);
            return true;
        }

        /// <summary>
        /// Deletes a post if the caller is a forum moderator, or if the post is a style detection
        /// post. For other posts it sends the two deletion mails first, when mail notification is
        /// on, and resets the related caches afterwards. A caller who does not qualify gets
        /// MetaPostException.
        /// </summary>
        public bool DeleteItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
        {
            PostController pc = new PostController();
            ForumController fc = new ForumController();
            int postId = Convert.ToInt32(itemId);
            PostInfo post = pc.PostGet(postId, portalSettings.PortalId);
            if (post == null)
            {
                throw new MetaPostException("NoPostAvailable", "There was en error retrieving the Forum entry.  Try closing and restarting the software you're using to edit your Forum post.");
            }
            // Even a style detection post needs the forum to be in the caller's list before the
            // moderator test is reached.
            MetaPostServices.AuthorizeUser(AuthorizationType.RecentPosts, post.ForumID.ToString(), this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));
            ForumInfo forum = fc.GetForum(post.ForumID);
            Config config = Config.GetForumConfig(forum.ModuleID);
            ModuleSecurity security = new ModuleSecurity(forum.ModuleID, GetTabId(forum.ForumID.ToString()), forum.ForumID, userInfo.UserID);
            // Computed once and used three times: to bypass the moderator test, to skip mail and
            // to skip cache resets.
            bool isStyleDetectionPost = this.IsStyleDetectionPost(post);

            // Make sure this is a moderator.
            if (security.IsForumModerator() || isStyleDetectionPost)
            {
                string deleteNotes = MetaPostServices.GetString("DeleteNotes", "Item deleted from WLW.", this.LocalizationFilePath, portalSettings.DefaultLanguage);
                string mySettingsLink = Utils.MySettingsLink(GetTabId(forum.ForumID.ToString()), forum.ModuleID);
                string link = Utils.ContainerViewForumLink(GetTabId(forum.ForumID.ToString()), forum.ForumID, false);
                // Both mails are sent before PostDelete, while the post still exists for
                // SendForumMail to read by id.
                if (config.MailNotification && !isStyleDetectionPost)
                {
                    Utils.SendForumMail(postId, link, ForumEmailType.ThreadDeleted, deleteNotes, config, mySettingsLink, portalSettings.PortalId);
                    Utils.SendForumMail(postId, link, ForumEmailType.ThreadDeletedDone, deleteNotes, config, mySettingsLink, portalSettings.PortalId);
                }

                // The author is kept from the already loaded post object so its user id can be
                // used for the cache reset after deletion.
                ForumUser user = post.Author;
                pc.PostDelete(postId, post.ModuleId, deleteNotes, portalSettings.PortalId, forum.GroupID);

                if (!isStyleDetectionPost)
                {
                    PostInfo.ResetPostInfo(postId);
                    ThreadInfo.ResetThreadInfo(post.ThreadID);
                    ForumInfo.ResetForumInfo(forum.ForumID);
                    ForumUserController.ResetForumUser(user.UserID);
                    ThreadController.ResetThreadListCached(forum.ForumID, forum.ModuleID);
                    // With aggregated forums the module also caches a thread list under forum id
                    // -1, and that list is reset too.
                    if (config.AggregatedForums) ThreadController.ResetThreadListCached(-1, forum.ModuleID);
                }
            }
            else
                throw new MetaPostException("NoDeleteRights", "The rights to delete a thread are only available to forum moderators.");

            return true;
        }

        /// <summary>
        /// True only when both the subject and the body contain the same fixed marker string.
        /// Having it in just one of them is not enough.
        /// </summary>
        private bool IsStyleDetectionPost(PostInfo postInfo)
        {
            bool retVal = postInfo.Subject.Contains("3bfe001a-32de-4114-a6b4-4005b770f6d7") && postInfo.Body.Contains("3bfe001a-32de-4114-a6b4-4005b770f6d7");
            return retVal;
        }

        /// <summary>
        /// Returns an empty array for every input.
        /// </summary>
        public ItemCategoryInfo[] GetCategories(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings)
        {
            List<ItemCategoryInfo> retVal = new List<ItemCategoryInfo>();

            return retVal.ToArray();
        }

        /// <summary>
        /// Returns true without storing anything.
        /// </summary>
        public bool SetItemCategories(string itemId, ItemCategory[] itemCategories, UserInfo userInfo, PortalSettings portalSettings)
        {
            return true;
        }

        /// <summary>
        /// Returns an empty array for every input.
        /// </summary>
        public ItemCategory[] GetItemCategories(string itemId, UserInfo userInfo, PortalSettings portalSettings)
        {
            List<ItemCategory> retVal = new List<ItemCategory>();
            return retVal.ToArray();
        }

        /// <summary>
        /// Returns 0 for every input.
        /// </summary>
        public int NewCategory(string moduleLevelId, NewItemCategory category, UserInfo userInfo, PortalSettings portalSettings)
        {
            return 0;
        }
        #endregion

        /// <summary>
        /// Used for edits: finds the stored post only to learn its forum, then hands off to the
        /// main overload. That overload loads the post again by item.ItemId.
        /// </summary>
        private int UpdatePost(Item item, UserInfo userInfo, PortalSettings portalSettings)
        {
            int postId = Convert.ToInt32(item.ItemId);
            PostController pc = new PostController();
            PostInfo post = pc.PostGet(postId, portalSettings.PortalId);
            if (post == null)
            {
                throw new MetaPostException("NoPostAvailable", "There was en error retrieving the Forum entry.  Try closing and restarting the software you're using to edit your Forum post.");
            }

            return this.UpdatePost(item, post.ForumID, userInfo, portalSettings);
        }

        /// <summary>
        /// Main write path. It authorizes, checks thread and forum rules, and splits off quoted
        /// content. It then encodes and filters the text, adds a thread, adds a reply or updates
        /// the post, resets caches, records the link and sends mail. Returns the id of the post
        /// that was created or changed.
        /// </summary>
        private int UpdatePost(Item item, int forumId, UserInfo userInfo, PortalSettings portalSettings)
        {
            MetaPostServices.AuthorizeUser(AuthorizationType.RecentPosts, forumId.ToString(), this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));
            PostInfo post;
            PostController pc = new PostController();
            ForumController fc = new ForumController();
            ForumInfo forumInfo = fc.GetForum(forumId);
            Config config = Config.GetForumConfig(forumInfo.ModuleID);
            bool isEdit = false;
            ForumEmailType forumEmailType;
            ForumUserController fuc = new ForumUserController();
            // The forum user record is used only later, for its IsTrusted flag when deciding on
            // moderation mail.
            ForumUser forumUser = fuc.UserGet(portalSettings.PortalId, userInfo.UserID, forumInfo.ModuleID);
            ModuleSecurity security = new ModuleSecurity(forumInfo.ModuleID, GetTabId(forumInfo.ForumID.ToString()), forumInfo.ForumID, userInfo.UserID);
            // -1 is the new-thread value set by NewItem.
            int postId = Convert.ToInt32(item.ItemId);

            // The item ID may be a new post, which would not be in the database.  If it is
            // not there, create a new post item.
            if (postId == -1)
            {
                post = new PostInfo();
                post.PostID = -1;
            }
            else
            {
                post = pc.PostGet(postId, portalSettings.PortalId);
            }

            // This is an WLW post, not part of the forums.ascx implementation
            // assumes we're replying to a thread anyway.
            ThreadController threadController = new ThreadController();
            // When ThreadGet returns null, both thread checks below are skipped and only the
            // forum-active check applies.
            ThreadInfo threadInfo = threadController.ThreadGet(post.ThreadID);

            if (threadInfo != null)
            {
                // if this thread is closed and the user isn't a forum moderator, bail
                if (threadInfo.IsClosed && !security.IsForumModerator())
                {
                    // Check to see if the user can reply to this restricted thread as an exception.
                    if (post.ParentThread.ParentForum.PublicPosting)
                    {
                        // In a closed thread in a public-posting forum, only the user who started
                        // the thread may continue.
                        if (post.ParentThread.StartedByUser.UserID != userInfo.UserID)
                            throw new MetaPostException("NoReplyPrivilege", "The user for this account does not have the necessary privileges to reply to this message.");                        
                    }
                    else
                    {
                        // In a closed restricted forum, the user needs the restricted-reply right
                        // and must also be the thread starter.
                        if (!security.IsAllowedToPostRestrictedReply() || userInfo.UserID != post.ParentThread.StartedByUser.UserID)
                            throw new MetaPostException("NoReplyPrivilege", "The user for this account does not have the necessary privileges to reply to this message.");                        
                    }
                }

                // if this thread is open and this is not a public posting forum, check if the user is allowed to post
                if (!threadInfo.IsClosed && threadInfo.ParentForum.IsActive && (!post.ParentThread.ParentForum.PublicPosting && !security.IsAllowedToPostRestrictedReply()))
                {
                    // An open thread in an active forum without public posting still needs the
                    // restricted-reply right.
                    throw new MetaPostException("NoReplyPrivilege", "The user for this account does not have the necessary privileges to reply to this message.");                    
                }
            }

            // if this forum is inactive and the user isn't a forum moderator, bail
            if (!forumInfo.IsActive && !security.IsForumModerator())
            {
                // Inactive forums accept writes from moderators only.
                throw new MetaPostException("NoReplyPrivilege", "The user for this account does not have the necessary privileges to reply to this message.");
            }

            // For blog-post items, everything from the first "<!--itcMore-->" to the end becomes
            // ExtendedContent and is removed from Content. Singleline lets the match cross line
            // breaks. Example: "Thanks!<br />Enter reply above this
            // line.<!--more--><!--itcMore--><p>quoted</p>" keeps only the part up to
            // "<!--more-->".
            if (item.ItemType == ItemType.BlogPost)
            {
                RegexOptions options = RegexOptions.IgnoreCase | RegexOptions.Singleline;
                string extContent = Regex.Match(item.Content, @"<!--itcMore-->(?<extContent>.*)", options).Groups["extContent"].Value;
                item.ExtendedContent = extContent;
                item.Content = Regex.Replace(item.Content, @"<!--itcMore-->.*", string.Empty, options);
            }

            post.Subject = item.Title;
            // The body is stored HTML-encoded, which is why the read paths call HtmlDecode. It is
            // also why the instruction is later searched for in encoded form.
            post.Body = HttpUtility.HtmlEncode(item.Content);

            // An existing id counts as an edit only when ExtendedContent is empty. When it is not
            // empty, the existing post becomes the parent of a new reply.
            if (post.PostID != -1 && (string.IsNullOrEmpty(item.ExtendedContent)))
                isEdit = true;

            PortalSecurity oForumSecurity = new PortalSecurity();
            // The client address comes from the current request and is passed through the NoMarkup
            // input filter before it is stored with the post.
            string ipAddress = HttpContext.Current.Request.UserHostAddress;

            ipAddress = oForumSecurity.InputFilter(ipAddress, PortalSecurity.FilterFlag.NoMarkup);

            if (config.DisableHTMLPosting)
            {
                post.Body = Utils.StripHTML(post.Body);
            }

            // The subject is not HTML-encoded like the body; it gets the NoScripting filter, then
            // optional stripping and the word filter.
            post.Subject = oForumSecurity.InputFilter(post.Subject, PortalSecurity.FilterFlag.NoScripting);
            if (config.DisableHTMLPosting)
            {
                post.Subject = Utils.StripHTML(post.Subject);
            }
            WordFilterController wc = new WordFilterController();
            if (config.EnableBadWordFilter)
            {
                post.Body = wc.FilterBadWord(post.Body);
            }
            if (config.FilterSubject)
            {
                post.Subject = wc.FilterBadWord(post.Subject);
            }

            if (post.PostID == -1)
            {
                // A new thread is allowed in a public-posting forum, or in a restricted forum for
                // users allowed to start restricted threads. Parent id 0 makes the new post a
                // thread start.
                if ((!forumInfo.PublicPosting && security.IsAllowedToStartRestrictedThread()) || forumInfo.PublicPosting)
                {
                    postId = this.PostAddAdapter(0, forumInfo, post, pc, portalSettings, userInfo, ipAddress);
                    DotNetNuke.Modules.Forum.ThreadInfo.ResetThreadInfo(postId);
                    // The returned post id is also used as the thread id, for the link and for the
                    // cache reset.
                    post.ThreadID = postId;
                    forumEmailType = ForumEmailType.NewThread;
                }
                else
                {
                    throw new MetaPostException("NoPostPrivilege", "The user for this account does not have the necessary privileges to post to this forum.");                    
                }
            }
            else
            {
                if (isEdit)
                {
                    // Only the author of a post or a forum moderator may change it.
                    if ((post.Author == null || post.Author.UserID != userInfo.UserID) && !security.IsForumModerator())
                        throw new MetaPostException("NoEditPrivilege", "The user for this account does not have the necessary privileges to edit this message.");

                    pc.PostUpdate(post.ThreadID, post.PostID, true, post.Subject, post.Body, false, System.DateTime.Now, false, userInfo.UserID, string.Empty, portalSettings.PortalId, -1, -1);
                    postId = post.PostID;
                    forumEmailType = ForumEmailType.EditedPost;
                }
                else
                {
                    // Check for plugin end demarcator.  Our demarcator is "Enter reply above this line."
                    string lookFor = MetaPostServices.GetString("PostReplyInstructions", "Enter reply above this line.", LocalizationFilePath, portalSettings.DefaultLanguage);
                    RegexOptions options = RegexOptions.IgnoreCase | RegexOptions.Singleline;
                    // Removes the instruction line together with the break before it, in both "<br
                    // />" and "<br>" form, matching the encoded text. The localized instruction is
                    // inserted into the regex pattern as it is.
                    post.Body = Regex.Replace(post.Body, "&lt;br /&gt;" + lookFor, string.Empty, options);
                    post.Body = Regex.Replace(post.Body, "&lt;br&gt;" + lookFor, string.Empty, options); 
                    
                    // The reply's parent is the post the client loaded.
                    postId = this.PostAddAdapter(post.PostID, forumInfo, post, pc, portalSettings, userInfo, ipAddress);
                    forumEmailType = ForumEmailType.NewPost;
                }

                // Style detection posts skip these resets, the forum-level resets and the mail
                // below. The temporary URL is still set for them.
                if (!item.StyleDetectionPost)
                {
                    DotNetNuke.Modules.Forum.ThreadInfo.ResetThreadInfo(postId);
                    DotNetNuke.Modules.Forum.PostInfo.ResetPostInfo(postId);
                }
            }

            if (!item.StyleDetectionPost)
            {
                DotNetNuke.Modules.Forum.ForumInfo.ResetForumInfo(forumId);
                DotNetNuke.Modules.Forum.ForumUserController.ResetForumUser(userInfo.UserID);
                DotNetNuke.Modules.Forum.ThreadController.ResetThreadListCached(forumId, forumInfo.ModuleID);
                if (config.AggregatedForums) 
                    ThreadController.ResetThreadListCached(-1, forumInfo.ModuleID);
            }

            // We need to set the temp URL before we send an email notification ping.
            string linkValue = Utils.ContainerViewPostLink(GetTabId(forumId.ToString()), forumId, post.ThreadID, postId);            
            // Stored under ProviderKey and points at the post that was just created or edited.
            MetaPostServices.SetTempInstallUrl(this.ProviderKey, linkValue);

            // dirty hack to avoid style detecting posts to be seen by the end users
            if (!item.StyleDetectionPost)
            {
                // send email notification
                PostInfo newPost = DotNetNuke.Modules.Forum.PostInfo.GetPostInfo(postId, portalSettings.PortalId);
                string url = string.Empty;
                string mySettingsLink = Utils.MySettingsLink(GetTabId(forumInfo.ForumID.ToString()), forumInfo.ModuleID);

                // The | is evaluated before the &&. The queue branch therefore needs a moderated
                // forum plus either an untrusted user or a user who is not unmoderated.
                if (forumInfo.IsModerated && (!forumUser.IsTrusted) | (!security.IsUnmoderated()))
                {
                    forumEmailType = ForumEmailType.NewPostInModerationQueue;
                    // Queued posts link to the forum's moderation page rather than the thread.
                    // Mail goes out when notifications are on.
                    url = Utils.ContainerPostToModerateLink(GetTabId(forumInfo.ForumID.ToString()), newPost.ForumID, newPost.ModuleId);
                    if (config.MailNotification) 
                        Utils.SendForumMail(postId, url, forumEmailType, "Moderated Post", config, mySettingsLink, portalSettings.PortalId);
                }
                else
                {
                    url = Utils.ContainerViewThreadLink(GetTabId(forumInfo.ForumID.ToString()), newPost.ForumID, newPost.ThreadID);
                    if (config.MailNotification)
                    {
                        // Mail for edits also needs EnableEditEmails; new threads and replies need
                        // only MailNotification.
                        if (forumEmailType == ForumEmailType.EditedPost)
                        {
                            if (config.EnableEditEmails)
                            {
                                Utils.SendForumMail(postId, url, forumEmailType, "Unmoderated Post", config, mySettingsLink, portalSettings.PortalId);
                            }
                        }
                        else
                        {
                            Utils.SendForumMail(postId, url, forumEmailType, "Unmoderated Post", config, mySettingsLink, portalSettings.PortalId);
                        }
                    }
                }
            }

            // The id of the post that was added or updated, returned to NewItem or EditItem.
            return postId;
        }

        /// <summary>
        /// Adapts the PostAdd method to DotNetNuke version changes (very hacky)
        /// </summary>
        private int PostAddAdapter(int parentPostId, ForumInfo forumInfo, PostInfo postInfo, PostController postController, PortalSettings portalSettings, UserInfo userInfo, string remoteAddress)
        {
            int retVal;
            // Finds PostAdd by reflection and passes its arguments by position. This lets the same
            // code call either a 15-parameter or a 17-parameter form.
            System.Reflection.MethodInfo mi = postController.GetType().GetMethod("PostAdd");
            System.Reflection.ParameterInfo[] parameters = mi.GetParameters();
            object[] list;

            // The first 15 values are the same in both branches. Any parameter count other than 15
            // gets the 17-value array, which adds the forum's IsModerated flag and GroupID at
            // positions 15 and 16.
            if (parameters.Length == 15)
            {
                list = new object[15];
                list.SetValue(parentPostId, 0);
                list.SetValue(forumInfo.ForumID, 1);
                list.SetValue(userInfo.UserID, 2);
                list.SetValue(remoteAddress, 3);
                list.SetValue(true, 4);
                list.SetValue(postInfo.Subject, 5);
                list.SetValue(postInfo.Body, 6);
                list.SetValue(false, 7);
                list.SetValue(System.DateTime.Now, 8);
                list.SetValue(false, 9);
                list.SetValue(0, 10);
                list.SetValue(string.Empty, 11);
                list.SetValue(portalSettings.PortalId, 12);
                list.SetValue(-1, 13);
                list.SetValue(-1, 14);
            }
            else
            {
                list = new object[17];
                list.SetValue(parentPostId, 0);
                list.SetValue(forumInfo.ForumID, 1);
                list.SetValue(userInfo.UserID, 2);
                list.SetValue(remoteAddress, 3);
                list.SetValue(true, 4);
                list.SetValue(postInfo.Subject, 5);
                list.SetValue(postInfo.Body, 6);
                list.SetValue(false, 7);
                list.SetValue(System.DateTime.Now, 8);
                list.SetValue(false, 9);
                list.SetValue(0, 10);
                list.SetValue(string.Empty, 11);
                list.SetValue(portalSettings.PortalId, 12);
                list.SetValue(-1, 13);
                list.SetValue(-1, 14);
                list.SetValue(forumInfo.IsModerated, 15);
                list.SetValue(forumInfo.GroupID, 16);
            }

            // Invoke returns a boxed value that is unboxed to the new post id.
            retVal = (int)mi.Invoke(postController, list);
            return retVal;
        }

        /// <summary>
        /// Returns the page id used in links. A "sid" request value takes priority and must be an
        /// integer. Otherwise it returns the highest TabID of any page that holds the forum group's
        /// module, or -1 when there is none. Example: a module placed on tabs 56 and 73 gives 73.
        /// </summary>
        private int GetTabId(string forumId)
        {
            int retVal = -1;
            if (HttpContext.Current.Request["sid"] != null)
            {
                try
                {
                    // The bare catch turns both format and overflow errors into the
                    // "IntegerExpected" MetaPostException.
                    retVal = Convert.ToInt32(HttpContext.Current.Request["sid"]);
                }
                catch
                {
                    throw new MetaPostException("IntegerExpected", @"Please enter an integer for the sid parameter.  The Forum metaPost provider expects a valid TabId.");
                }
                return retVal;
            }
            // The forum id is parsed with Convert.ToInt32 before it is joined into the SQL text,
            // so non-numeric input throws here rather than reaching the query.
            string sql = @"SELECT MAX(tm.TabID) AS TabID FROM {databaseOwner}{objectQualifier}Forum_Groups fg (nolock) 
		INNER JOIN {databaseOwner}{objectQualifier}Forum_Forums ff (nolock) ON fg.GroupID = ff.GroupID 
		INNER JOIN {databaseOwner}{objectQualifier}TabModules tm (nolock) ON fg.ModuleID = tm.ModuleID WHERE ff.ForumID = " + Convert.ToInt32(forumId).ToString();
            using (IDataReader reader = DataProvider.Instance().ExecuteSQL(sql))
            {
                while (reader.Read())
                {
                    // MAX over no matching rows returns a single NULL row, which leaves the result
                    // at -1.
                    if (!(reader.IsDBNull(0)))
                    {
                        retVal = reader.GetInt32(0);
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Fills a localized template containing [DisplayName], [CreatedDate|format] and
        /// [CreatedTime|format] tokens, matched case-insensitively. The text after "|" is used as
        /// the .NET format string for the post's creation time. With the default template, "d" and
        /// "t" give the short date and short time.
        /// </summary>
        private string GetAuthorInfo(PostInfo postInfo, PortalSettings portalSettings)
        {
            RegexOptions options = RegexOptions.IgnoreCase | RegexOptions.Singleline;
            string retVal = MetaPostServices.GetString("PostAuthorInfo", "by [DisplayName] on <span class=\"Forum_HeaderText\">[CreatedDate|d] at [CreatedTime|t]</span>", this.LocalizationFilePath, portalSettings.DefaultLanguage);
            // Group.ToString returns the matched text, or an empty string when the template has no
            // such token.
            string sCreatedDatePattern = Regex.Match(retVal, @"\[createddate\|(?<pattern>[^\]]+)\]", options).Groups["pattern"].ToString();
            string sCreatedTimePattern = Regex.Match(retVal, @"\[createdtime\|(?<pattern>[^\]]+)\]", options).Groups["pattern"].ToString();

            retVal = Regex.Replace(retVal, @"\[displayname\]", postInfo.Author.DisplayName, options);
            if (sCreatedDatePattern != null)
                retVal = Regex.Replace(retVal, @"\[createddate\|(?<pattern>[^\]]+)\]", postInfo.CreatedDate.ToString(sCreatedDatePattern), options);
            if (sCreatedTimePattern != null)
                retVal = Regex.Replace(retVal, @"\[createdtime\|(?<pattern>[^\]]+)\]", postInfo.CreatedDate.ToString(sCreatedTimePattern), options);

            return retVal;
        }

        #region "Private Classes"

        // Comparers that will assist lists with sorting.
        private class ModuleInfoStructComparer : IComparer<ModuleInfoStruct>
        {
            /// <summary>
            /// Ascending by ModuleName, compared according to the current culture.
            /// </summary>
            public int Compare(ModuleInfoStruct x, ModuleInfoStruct y)
            {
                return x.ModuleName.CompareTo(y.ModuleName);
            }
        }

        private class ItemComparer : IComparer<Item>
        {
            public int Compare(Item x, Item y)
            {
                // y is compared to x, so later DateCreated values sort first.
                return y.DateCreated.CompareTo(x.DateCreated);
            }
        }

        private class PostInfoComparer : IComparer<PostInfo>
        {
            public int Compare(PostInfo x, PostInfo y)
            {
                // Descending by PostID, so the highest id, the most recently added post, comes
                // first.
                return y.PostID.CompareTo(x.PostID);
            }
        }

        #endregion
    }
}
