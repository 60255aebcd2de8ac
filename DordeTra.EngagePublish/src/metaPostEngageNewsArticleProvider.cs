/*
 * Connects a remote editing client to the articles of a DotNetNuke portal through the IPublishable
 * interface. Requests identify a module by its tab-module id and carry Item objects. UpdateArticle
 * maps an Item onto an Article and saves it, then matches the item's category names to portal
 * categories and writes them through SetItemCategories. GetItem reverses that mapping, so Summary,
 * Content and ExtendedContent round-trip through MetaDescription, Description and ArticleText. A
 * featured image travels as a link wrapping an img marked alt="ai": it is cut out of the HTML into
 * Thumbnail on save and put back in front of Content on read.
 */
using System;
using System.Text;
using System.Text.RegularExpressions;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Web;
using DotNetNuke;
using DotNetNuke.Common;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Host;
using DotNetNuke.Data;
using Engage.Dnn.Publish;
using Engage.Dnn.Publish.Util;
using DordeTra;

namespace DordeTra
{
    public class metaPostEngageNewsArticleProvider : IPublishable
    {
        /// <summary>
        /// Set to true by ProcessSettingsFromCategories when the item's categories include the
        /// localized "Date as Expiration" name; UpdateArticle reads it to decide whether the item
        /// date becomes the article's end date.
        /// </summary>
        private bool _setAsEndDate;

        #region IPublishable Members

        /// <summary>
        /// Derived on each read from the friendly name of the "Engage: Publish" module definition;
        /// upload paths, SaveItemImages and SetTempInstallUrl are all keyed by this value.
        /// </summary>
        public string ProviderKey
        {
            get { return MetaPostServices.GetFriendlyNameFromModuleDefinition("Engage: Publish"); }
        }

        public string ManifestFilePath
        {
            get { return "/DesktopModules/prisaDex/manifests/wlwEngagePublish.xml"; }
        }

        public string LocalizationFilePath
        {
            get { return "/DesktopModules/prisaDex/App_LocalResources/prisaDexEngagePublish"; }
        }

        public string ImageUploadPath
        {
            get { return MetaPostServices.GetProviderImageUploadPath(ProviderKey); }
        }

        public string AttachmentUploadPath
        {
            get { return MetaPostServices.GetProviderAttachmentUploadPath(ProviderKey); }

        }

        public string SettingsUserControlPath
        {
            // Reading this property always throws NotSupportedException, so callers cannot rely on
            // a settings control for this provider.
            get { throw new NotSupportedException(); }
        }

        /// <summary>
        /// Gets the modules for user in a specified portal.
        /// </summary>
        public ModuleInfoStruct[] GetModulesForUser(UserInfo userInfo, PortalSettings portalSettings, string providerKey)
        {
            ModuleInfoStruct[] newSimpleModuleList = null;
            List<ModuleInfoStruct> list = new List<ModuleInfoStruct>();
            // An empty module list raises MetaPostException, but a non-empty list where the user
            // is privileged for none of the modules yields an empty array instead.
            List<DnnModuleInfoStruct> mList = MetaPostServices.GetModuleInfos(providerKey, portalSettings.PortalId);
            if (mList.Count > 0)
            {
                for (int i = 0; i < mList.Count; i++)
                {
                    // Authoring access means superuser, an administrator role, or any role listed
                    // in the PublishAuthorRole0 host setting.
                    if (IsUserPrivileged(userInfo, "PublishAuthorRole0", mList[i].ModuleId))
                    {
                        ModuleInfoStruct m = new ModuleInfoStruct();
                        ModuleController moduleController = new ModuleController();
                        ModuleInfo module = moduleController.GetModule(mList[i].ModuleId, mList[i].TabId, false);
                        // The tab-module id is what the client sends back as moduleLevelId, and
                        // the other methods convert it back to int for GetModuleInfo.
                        m.ModuleLevelId = mList[i].TabModuleId.ToString();
                        // Tidies the path for display: "//Home//News" becomes "/Home/News" and
                        // then "Home/News"; a path of exactly "/" is left as it is.
                        string tabPath = mList[i].TabPath.Replace("//", "/");

                        if (tabPath.Length > 1)
                        {
                            if (tabPath.Substring(0, 1) == "/")
                                tabPath = tabPath.Substring(1);
                        }

                        // Gives a label such as "Latest News (Home/News)", so modules with the
                        // same title on different pages can be told apart.
                        m.ModuleName = module.ModuleTitle + " (" + tabPath + ")";
                        m.Url = MetaPostServices.GetRedirectUrl(providerKey, mList[i].TabId);
                        list.Add(m);
                    }
                }
                newSimpleModuleList = list.ToArray();
            }
            else
            {
                throw new MetaPostException("NoModulesForUser", "There are no News Article modules associated with this user account.  Please enter a user account which has been associated with a blog.");
            }
            return newSimpleModuleList;
        }

        /// <summary>
        /// Retrieves the portal's current articles, filtered by user role.
        /// </summary>
        public Item[] GetRecentItems(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, int numberOfItems, RecentItemsRequestType requestType, string providerKey)
        {
            List<Item> itemList = new List<Item>();
            int moduleTabId = Convert.ToInt32(moduleLevelId);
            DnnModuleInfoStruct mInfo = MetaPostServices.GetModuleInfo(moduleTabId);
            string publishStatus = string.Empty;

            // Users outside the admin role group only see articles with ApprovalStatusId up to 3;
            // UpdateArticle saves published items with 3 and drafts with 1.
            if (!IsUserPrivileged(userInfo, "PublishAdminRole0", mInfo.ModuleId))
            {
                publishStatus = " AND ApprovalStatusId <= 3 ";
            }

            // Reads only the current, enabled version of each article in this portal, sorted by
            // name rather than by date.
            string sqlCommand =
            "SELECT Name, ItemId, ArticleText, CreatedDate, DisplayTabID, Disabled, Description, MetaKeywords, MetaDescription, MetaTitle, AuthorUserId, LastUpdated, ModuleId, ItemIdentifier, ItemIdentifier FROM "
            + MetaPostServices.DatabaseOwner + MetaPostServices.ObjectQualifier + "Publish_vwArticles" + " WHERE PortalID = " + portalSettings.PortalId
            + " AND IsCurrentVersion = 1 AND Disabled = 0 " + publishStatus + "ORDER BY [Name]";

            IDataReader dr = DataProvider.Instance().ExecuteSQL(sqlCommand);

            try
            {
                int i = 0;
                while (dr.Read())
                {
                    // Only body, date, title and id are filled; link and permalink stay empty,
                    // unlike in GetItem.
                    Item item = new Item();
                    item.Link = string.Empty;
                    item.Content = HttpUtility.HtmlDecode(dr["ArticleText"].ToString() ?? " ");
                    item.DateCreated = (DateTime)dr["CreatedDate"];
                    item.Title = dr["Name"].ToString();
                    item.Permalink = string.Empty;
                    item.ItemId = dr["ItemId"].ToString();
                    itemList.Add(item);
                    
                    // The check runs after the add, so at most numberOfItems rows are returned,
                    // yet a zero or negative count still returns the first row when any row
                    // exists.
                    if (i + 1 >= numberOfItems)
                        break;
                    
                    i = i + 1;
                }
            }
            finally
            {
                // The reader is disposed even when a row fails to convert, for example when
                // CreatedDate cannot be cast to DateTime.
                if (dr != null)
                {
                    dr.Dispose();
                }
            }

            return itemList.ToArray();
        }

        /// <summary>
        /// Gets a specific article, based on the blog entry's itemId.
        /// </summary>
        public Item GetItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
        {
            Item item = new Item();
            Article avItem = Article.GetArticle(Convert.ToInt32(itemId));

            // The lookup result is checked before any field is read, so an unknown id surfaces as
            // MetaPostException.
            if (avItem == null)
            {
                throw new MetaPostException("NoPostAvailable", "There was en error retrieving the blog entry.  Try closing and restarting the software you're using to edit your blog post.");
            }
            item.ItemId = avItem.ItemId.ToString();
            item.Title = avItem.Name;
            item.DateCreated = Convert.ToDateTime(avItem.CreatedDate);
            // The permalink points to the article's display page, not to an article-specific
            // address.
            item.Permalink = Globals.NavigateURL(avItem.DisplayTabId);
            item.StartDate = Convert.ToDateTime(avItem.StartDate);
            // This mirrors UpdateArticle: ArticleText feeds ExtendedContent and Description feeds
            // Content, and both are HTML-decoded.
            item.ExtendedContent = HttpUtility.HtmlDecode(avItem.ArticleText);
            string imageUrl = avItem.Thumbnail;
            item.Content = HttpUtility.HtmlDecode(avItem.Description);
            item.Keywords = avItem.MetaKeywords;
            // Holds primary and secondary categories, with each id listed once.
            List<ItemCategory> categoryList = GetArticleCategories(avItem);
            List<String> categoryNameList = new List<String>();

            foreach (ItemCategory category in categoryList)
            {
                categoryNameList.Add(category.CategoryName);
            }

            item.Categories = categoryNameList.ToArray();
            // Runs last, so the thumbnail goes back as an image tag at the very front of Content,
            // reversing GetFeaturedImage on save.
            ShowFeaturedImage(ref item, imageUrl);
            return item;
        }

        /// <summary>
        /// Creates a new article from the item.
        /// </summary>
        public string NewItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
        {
            // Image references are collected before the featured image link is cut out of the
            // HTML.
            List<string> imageList = MetaPostServices.GetImageListFromItem(ref item);
            int itemId;
            string featuredImage = GetFeaturedImage(ref item);
            DnnModuleInfoStruct moduleInfo = MetaPostServices.GetModuleInfo(Convert.ToInt32(moduleLevelId));

            // -1 is the value UpdateArticle checks to create a new article on the module's tab
            // instead of loading an existing one.
            item.ItemId = -1;
            itemId = UpdateArticle(item, moduleInfo, featuredImage, userInfo, portalSettings);
            // Images are saved only after the article exists, because they are stored under its
            // new id.
            MetaPostServices.SaveItemImages(itemId, imageList, this.ProviderKey, portalSettings, userInfo.UserID);
            return itemId.ToString();
        }

        /// <summary>
        /// Updates a current article from the item.
        /// </summary>
        public bool EditItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
        {
            List<string> imageList = MetaPostServices.GetImageListFromItem(ref item);
            string featuredImage = GetFeaturedImage(ref item);
            DnnModuleInfoStruct moduleInfo = MetaPostServices.GetModuleInfo(Convert.ToInt32(moduleLevelId));
            // The article is found through item.ItemId, so the item must carry an existing id;
            // errors such as a missing category reach the caller as MetaPostException.
            UpdateArticle(item, moduleInfo, featuredImage, userInfo, portalSettings);
            MetaPostServices.SaveItemImages(Convert.ToInt32(item.ItemId), imageList, this.ProviderKey, portalSettings, userInfo.UserID);
            return true;
        }

        /// <summary>
        /// Deletes the article.
        /// </summary>
        public bool DeleteItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
        {
            // Reports true whenever the delete call returns without throwing.
            Engage.Dnn.Publish.Item.DeleteItem(Convert.ToInt32(itemId));
            return true;
        }

        /// <summary>
        /// Gets the settings categories and the portal's article categories.
        /// </summary>
        public ItemCategoryInfo[] GetCategories(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings)
        {
            List<ItemCategoryInfo> categoryList = new List<ItemCategoryInfo>();
            DnnModuleInfoStruct moduleInfo = MetaPostServices.GetModuleInfo(Convert.ToInt32(moduleLevelId));
            // Fetched up front, so the Categories branch is added only when the portal has at
            // least one category.
            List<ItemCategoryInfo> moduleCategoryList = GetModuleCategories(portalSettings.PortalId);
            
            //Write Settings Category
            ItemCategoryInfo category = new ItemCategoryInfo();
            // The pseudo entries get fixed ids, but the client sends category names back, so
            // ProcessSettingsFromCategories recognizes them by localized name rather than by id.
            category.CategoryId = 2000001;
            category.CategoryName = MetaPostServices.GetString("PublishSettings", "Settings", LocalizationFilePath, portalSettings.DefaultLanguage);
            category.Description = category.CategoryName;
            category.HtmlUrl = "http://www.engagemodules.com/" + category.CategoryId; 
            category.RssUrl = "http://www.engagemodules.com/" + category.CategoryId;
            categoryList.Add(category);

            //Write Expiration Category
            category = new ItemCategoryInfo();
            category.CategoryId = 2000005;
            category.CategoryName = MetaPostServices.GetString("DateAsExpiration", "Date as Expiration", LocalizationFilePath, portalSettings.DefaultLanguage);
            category.Description = category.CategoryName;
            category.HtmlUrl = "http://www.engagemodules.com/" + category.CategoryId; 
            category.RssUrl = "http://www.engagemodules.com/" + category.CategoryId;
            // Nests the expiration entry under the Settings entry, giving the client a two-level
            // settings branch.
            category.ParentId = 2000001;
            categoryList.Add(category);
            
            if (moduleCategoryList.Count > 0)
            {
                //Write Categories Category
                ItemCategoryInfo dnnCategory = new ItemCategoryInfo();
                dnnCategory.CategoryId = 2000004;
                dnnCategory.CategoryName = MetaPostServices.GetString("PublishCategories", "Categories", LocalizationFilePath, portalSettings.DefaultLanguage);
                dnnCategory.Description = dnnCategory.CategoryName;
                dnnCategory.HtmlUrl = "http://www.engagemodules.com/" + category.CategoryId;
                dnnCategory.RssUrl = "http://www.engagemodules.com/" + category.CategoryId;
                categoryList.Add(dnnCategory);
                
                foreach (ItemCategoryInfo dnnModuleCategory in moduleCategoryList)
                {
                    ItemCategoryInfo subCategory = new ItemCategoryInfo();
                    subCategory.CategoryId = dnnModuleCategory.CategoryId;
                    subCategory.Description = dnnModuleCategory.CategoryName;
                    subCategory.CategoryName = dnnModuleCategory.CategoryName;
                    subCategory.HtmlUrl = "http://www.engagemodules.com/" + category.CategoryId; 
                    subCategory.RssUrl = "http://www.engagemodules.com/" + category.CategoryId;
                    // Categories whose parent id is 5 are hung under the Categories entry, and the
                    // rest keep their real parent: a parent of 5 becomes 2000004, while a parent
                    // of 42 stays 42.
                    subCategory.ParentId = dnnModuleCategory.ParentId != 5 ? dnnModuleCategory.ParentId : 2000004;
                    categoryList.Add(subCategory);
                }
            }
            return categoryList.ToArray();
        }

        /// <summary>
        /// Adds the categories the article does not have yet.
        /// </summary>
        public bool SetItemCategories(string itemId, ItemCategory[] itemCategories, UserInfo userInfo, PortalSettings portalSettings)
        {
            Article article = Article.GetArticle(Convert.ToInt32(itemId));
            List<string> categoriesToExclude = GetCategoriesToExclude(portalSettings);
            List<ItemCategory> currentCategories = GetArticleCategories(article);
            List<ItemCategory> categoriesToAdd = new List<ItemCategory>();
            List<ItemCategory> categoriesToRemove = new List<ItemCategory>();
            
            // Collects the categories the article has but the request lacks; matching is by id
            // string, not by name.
            foreach (ItemCategory currentCategory in currentCategories)
            {
                bool foundIt = false;

                foreach (ItemCategory cat in itemCategories)
                {
                    if (cat.CategoryId == currentCategory.CategoryId)
                    {
                        foundIt = true;
                        break;
                    }
                }

                if (foundIt == false)
                {
                    categoriesToRemove.Add(currentCategory);
                }
            }

            // Requested categories already linked to the article are skipped, so repeating the
            // same request adds nothing.
            foreach (ItemCategory category in itemCategories)
            {
                bool foundIt = false;

                foreach (ItemCategory currentCategory in currentCategories)
                {
                    if (category.CategoryId == currentCategory.CategoryId)
                    {
                        foundIt = true;
                        break;
                    }
                }

                if (foundIt == false)
                {
                    categoriesToAdd.Add(category);
                }
            }

            int i = 0;
            
            foreach (ItemCategory category in categoriesToAdd)
            {
                // The first new category is written as type 28, which GetArticleCategories reads
                // back as primary, and each later one as type 29: adding ids 7 and 9 to an article
                // with none makes 7 primary and 9 secondary.
                if (i == 0)
                {
                    ItemRelationship.AddItemRelationship(article.ItemId, article.ItemVersionId, Convert.ToInt32(category.CategoryId), 28, DateTime.Now.ToString(), string.Empty, 0);
                }
                else
                {
                    ItemRelationship.AddItemRelationship(article.ItemId, article.ItemVersionId, Convert.ToInt32(category.CategoryId), 29, DateTime.Now.ToString(), string.Empty, 0);
                }

                i = i + 1;
            }
            
            return true;
        }

        /// <summary>
        /// Returns a list of categories assigned to an item.
        /// </summary>
        public ItemCategory[] GetItemCategories(string itemId, UserInfo userInfo, PortalSettings portalSettings)
        {
            Article avItem = Article.GetArticle(Convert.ToInt32(itemId));
            List<ItemCategory> categoryList = GetArticleCategories(avItem);
            
            return categoryList.ToArray();
        }

        /// <summary>
        /// Creating categories is not supported.
        /// </summary>
        public int NewCategory(string moduleLevelId, NewItemCategory category, UserInfo userInfo, PortalSettings portalSettings)
        {
            // Always throws, so clients cannot create categories through this provider.
            throw new MetaPostException("FeatureNotImplemented", "This feature is currently not implemented.");
        }

        #endregion

        #region private
        /// <summary>
        /// When extended content exists, Content moves into Summary and ExtendedContent into
        /// Content; with empty extended content the item is left untouched.
        /// </summary>
        private void ExtractSummaryFromExtendedContent(ref Item item)
        {
            if (!string.IsNullOrEmpty(item.ExtendedContent))
            {
                item.Summary = item.Content;
                item.Content = item.ExtendedContent;
            }
        }

        /// <summary>
        /// Joins Summary and Content around a more marker, so "Intro" and "Body" give
        /// "Intro&lt;!--more--&gt;Body"; a lone Summary moves into Content, and in both cases
        /// Summary ends up empty.
        /// </summary>
        private void FindAndPlaceSummary(ref Item item)
        {
            if (!string.IsNullOrEmpty(item.Summary) && !string.IsNullOrEmpty(item.Content))
            {
                item.Content = item.Summary + "<!--more-->" + item.Content;
                item.Summary = "";
            }
            else if (!string.IsNullOrEmpty(item.Summary) && string.IsNullOrEmpty(item.Content))
            {
                item.Content = item.Summary;
                item.Summary = string.Empty;
            }
        }

        private List<string> GetCategoriesToExclude(PortalSettings portalSettings)
        {
            // Holds the localized names of the three pseudo entries built by GetCategories, so
            // they can be told apart from portal categories.
            List<string> categoriesToExclude = new List<string>();
            categoriesToExclude.Add(MetaPostServices.GetString("PublishSettings", "Settings", LocalizationFilePath, portalSettings.DefaultLanguage));
            categoriesToExclude.Add(MetaPostServices.GetString("DateAsExpiration", "Date as Expiration", LocalizationFilePath, portalSettings.DefaultLanguage));
            categoriesToExclude.Add(MetaPostServices.GetString("PublishCategories", "Categories", LocalizationFilePath, portalSettings.DefaultLanguage));

            return categoriesToExclude;
        }

        private void ProcessSettingsFromCategories(string[] categories, PortalSettings portalSettings)
        {
            foreach (string category in categories)
            {
                // Compares with the name in the portal's default language, the same string
                // GetCategories showed the client.
                if (category == MetaPostServices.GetString("DateAsExpiration", "Date as Expiration", LocalizationFilePath, portalSettings.DefaultLanguage))
                {
                    _setAsEndDate = true;
                }
            }
        }

        
        private bool IsUserPrivileged(UserInfo userInfo, string roleGroup, int moduleLevelId)
        {
            // Checks run in order: superuser, administrator role names, then the host setting
            // named by roleGroup; the first match returns true.
            if (userInfo.IsSuperUser)
                return true;

            if (IsAdmin(userInfo.Roles))
                return true;

            string RoleSetting = DotNetNuke.Entities.Host.HostSettings.GetHostSetting(roleGroup);

            if (!String.IsNullOrEmpty(RoleSetting))
            {
                // A setting of "Editors;Writers" grants access to members of either role.
                string[] authorizedRoles = RoleSetting.Split(';');
                
                foreach (string authorizedRole in authorizedRoles)
                {
                    if (userInfo.IsInRole(authorizedRole))
                        return true;

                }
            }
            
            return false;

        }

        private bool IsAdmin(string[] roles)
        {
            foreach (string role in roles)
            {
                // "Administrators" must match exactly, while the other role name is compared in
                // lower case.
                if (role == "Administrators" || role.ToLower() == "mp_na_editor")
                {
                    return true;
                }
            }
            return false;
        }
        
        private string GetFeaturedImage(ref Item item)
        {
            // Matches a link whose tag mentions an image extension and that wraps an img marked
            // alt="ai", such as <a href="/img/p.jpg"><img src="/img/p_t.jpg" alt="ai" /></a>.
            string regex = "<a[^>]+?(?:png|jpg|jpeg|gif)[^>]+?>[^<]*?<img[^>]+?alt=\"ai\"[^>]+>[^<]*?</a>";
            RegexOptions options = RegexOptions.IgnoreCase | RegexOptions.Singleline;
            // Summary, Content and ExtendedContent are tried in that order; the first field with a
            // usable link supplies the URL and loses every matching link, while later fields stay
            // unchanged.
            string imageUrl = GetFeaturedImageUrl(item.Summary, regex);

            if (!string.IsNullOrEmpty(imageUrl))
            {
                item.Summary = Regex.Replace(item.Summary, regex, string.Empty, options);
                return imageUrl;
            }

            imageUrl = GetFeaturedImageUrl(item.Content, regex);

            if (!string.IsNullOrEmpty(imageUrl))
            {
                item.Content = Regex.Replace(item.Content, regex, string.Empty, options);
                return imageUrl;
            }

            imageUrl = GetFeaturedImageUrl(item.ExtendedContent, regex);

            if (!string.IsNullOrEmpty(imageUrl))
            {
                item.ExtendedContent = Regex.Replace(item.ExtendedContent, regex, string.Empty, options);
                return imageUrl;
            }

            // Reaching this line means no field matched, so an empty string is returned and no
            // HTML has changed.
            return imageUrl;
        }

        private string GetFeaturedImageUrl(string input, string regex)
        {
            string returnValue = string.Empty;

            if (!string.IsNullOrEmpty(input))
            {
                RegexOptions options = RegexOptions.IgnoreCase | RegexOptions.Singleline;
                // Null or empty input skips matching and yields an empty string.
                MatchCollection matchCollection = Regex.Matches(input, regex, options);

                foreach (Match match in matchCollection)
                {
                    string hrefRegex = "href=\"(?<src>[^\"]+?)\"";
                    // Reassigning the local does not disturb the loop, because the match
                    // collection holds the original string.
                    input = match.Value;
                    Match imageMatch = Regex.Match(input, hrefRegex, options);
                    
                    // Returns the href of the first match that has a quoted href, such as
                    // "/img/p.jpg" from the link above; matches without one are passed over.
                    if (imageMatch != null && imageMatch.Groups["src"].Captures.Count > 0)
                    {
                        returnValue = imageMatch.Groups["src"].Captures[0].Value;
                        break;
                    }
                }
            }

            return returnValue;
        }

        private void ShowFeaturedImage(ref Item item, string imageUrl)
        {
            if (!string.IsNullOrEmpty(imageUrl))
            {
                // Rebuilds the image as a bare img with the same alt marker; nothing is added when
                // the thumbnail is empty.
                string imageTag = "<img src=\"" + imageUrl + "\" alt=\"ai\" />";
                item.Content = imageTag + item.Content;
            }
        }

        private List<ItemCategory> GetArticleCategories(Article av)
        {
            List<ItemCategory> list = new List<ItemCategory>();
            // Type 28 links are read first and marked primary.
            ArrayList items = ItemRelationship.GetItemRelationships(av.ItemId, av.ItemVersionId, 28, false);

            foreach (ItemRelationship category in items)
            {
                string categoryName = Engage.Dnn.Publish.Util.ItemType.GetItemName(category.ParentItemId);
                ItemCategory cat = new ItemCategory();
                cat.CategoryId = category.ParentItemId.ToString();
                cat.CategoryName = categoryName;
                cat.IsPrimary = true;
                list.Add(cat);
            }
            
            items = ItemRelationship.GetItemRelationships(av.ItemId, av.ItemVersionId, 29, false);

            foreach (ItemRelationship category in items)
            {
                string categoryName = Engage.Dnn.Publish.Util.ItemType.GetItemName(category.ParentItemId);
                ItemCategory cat = new ItemCategory();
                cat.CategoryId = category.ParentItemId.ToString();
                cat.CategoryName = categoryName;
                cat.IsPrimary = false;

                // A category linked with both types is kept once, as primary, because the type 28
                // pass ran first.
                if (!list.Exists(listed => listed.CategoryId == cat.CategoryId))
                {
                    list.Add(cat);
                }
            }

            return list;
        }

        private int UpdateArticle(Item item, DnnModuleInfoStruct moduleInfo, string featuredImage, UserInfo userInfo, PortalSettings portalSettings)
        {
            // Rejects a save with no categories unless it is a style detection post, before any
            // article is created or loaded.
            if (item.Categories.Length == 0 && !item.StyleDetectionPost)
            {
                throw new MetaPostException("NoCategorySelected", "Please select a category.");
            }
            
            Article avItem;

            if (Convert.ToInt32(item.ItemId) == -1)
            {
                avItem = Article.Create(portalSettings.PortalId);
                avItem.DisplayTabId = moduleInfo.TabId;
            }
            else
            {
                avItem = Article.GetArticle(Convert.ToInt32(item.ItemId));
            }

            // Must run before the date logic below, because it sets the flag that logic reads.
            ProcessSettingsFromCategories(item.Categories, portalSettings);
            avItem.Name = item.Title;
            avItem.ArticleText = item.ExtendedContent;

            if (_setAsEndDate)
            {
                // With the expiration setting, an item date later than one day ago becomes
                // EndDate, so a date three days ahead ends the article then; an older date is
                // dropped, and CreatedDate is set to now in every branch.
                if (item.DateCreated > DateTime.Now.AddDays(-1))
                {
                    avItem.EndDate = item.DateCreated.ToString();
                    avItem.CreatedDate = DateTime.Now.ToString();
                }
                else
                {
                    avItem.CreatedDate = DateTime.Now.ToString();
                }
            }
            else
            {
                avItem.CreatedDate = DateTime.Now.ToString();
            }

            // Summary, Content and ExtendedContent map to MetaDescription, Description and
            // ArticleText, the reverse of GetItem.
            avItem.MetaDescription = item.Summary;
            avItem.Description = item.Content;
            avItem.ModuleId = moduleInfo.ModuleId;
            avItem.ApprovalStatusId = (item.Publish == true ? 3 : 1);
            avItem.LastUpdated = DateTime.Now.ToString();
            avItem.AuthorUserId = userInfo.UserID;
            avItem.Thumbnail = featuredImage;
            
            // A style detection post stores its Content as the article text, replacing
            // ExtendedContent.
            if (item.StyleDetectionPost)
            {
                avItem.ArticleText = item.Content;
            }

            // Saved before categories are written, so the relationships can use the article's item
            // and version ids.
            avItem.Save(userInfo.UserID);

            int articleItemId = avItem.ItemId;

            if (item.StyleDetectionPost)
            {
                // Records this article's page, with its itemid in the query string, as the
                // provider's temporary install URL.
                string path = Globals.NavigateURL(moduleInfo.TabId, string.Empty, new string[] { "itemid=" + avItem.ItemId });
                MetaPostServices.SetTempInstallUrl(ProviderKey, path);
            }

            List<ItemCategory> catsToSet = new List<ItemCategory>();
            List<ItemCategoryInfo> moduleCategories = GetModuleCategories(portalSettings.PortalId);
            
            if (item.Categories.Length > 0)
            {
                // The outer loop runs over portal categories, so catsToSet follows portal order
                // and its first entry becomes primary; names must match exactly, and names with no
                // portal category, such as the settings entries, are dropped.
                foreach (ItemCategoryInfo moduleCategory in moduleCategories)
                {
                    foreach (string categoryName in item.Categories)
                    {
                        if (moduleCategory.CategoryName == categoryName)
                        {
                            ItemCategory cat = new ItemCategory();
                            cat.CategoryId = moduleCategory.CategoryId.ToString();
                            cat.CategoryName = moduleCategory.CategoryName;
                            catsToSet.Add(cat);
                            break;
                        }
                    }
                }
            }
            else if (item.StyleDetectionPost)
            {
                // A style detection post without categories gets the first portal category, or
                // none when the portal has none.
                if (moduleCategories.Count > 0)
                {
                    ItemCategory nCat = new ItemCategory();
                    nCat.CategoryId = moduleCategories[0].CategoryId.ToString();
                    nCat.CategoryName = moduleCategories[0].CategoryName;
                    catsToSet.Add(nCat);
                }
            }
            else
            {
                // Reached only for an item with no categories that is not a style detection post,
                // which the opening check already rejects.
                throw new MetaPostException("NoCategorySelected", "Please select a category.");
            }

            // Goes through the public method, so only categories not yet on the article are added.
            SetItemCategories(avItem.ItemId.ToString(), catsToSet.ToArray(), userInfo, portalSettings);
            return articleItemId;
        }

        private List<ItemCategoryInfo> GetModuleCategories(int portalId)
        {
            DataTable categories = Category.GetCategoriesHierarchy(portalId);
            List<ItemCategoryInfo> list = new List<ItemCategoryInfo>();

            foreach (DataRow row in categories.Rows)
            {
                // Keeps only rows with relationship type 28, 29 or 36 and skips the rest of the
                // hierarchy.
                if ((int)row["RelationshipTypeId"] == 28 || (int)row["RelationshipTypeId"] == 29 || (int)row["RelationshipTypeId"] == 36)
                {
                    ItemCategoryInfo aCategory = new ItemCategoryInfo();
                    aCategory.CategoryId = (int)row["ItemId"];
                    aCategory.CategoryName = row["Name"].ToString();

                    // ParentId stays at its default when the row has no parent.
                    if (!row.IsNull("ParentItemId"))
                        aCategory.ParentId = (int)row["ParentItemId"];

                    list.Add(aCategory);
                }
            }

            return list;
        }
        #endregion
    }
}
