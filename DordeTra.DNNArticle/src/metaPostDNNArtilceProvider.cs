/*
 * Connects the DNNArticle module to the MetaPost publishing interface, so a remote client can list
 * the article modules a user may post to, read recent articles or article pages, and create, edit
 * and delete them. Writes are guarded twice: MetaPostServices.AuthorizeUser checks against the
 * module list from GetModulesForUser, and AuthorizeArticle adds an author-or-approver check.
 * Categories go out with a padded ordinal and dots turned into spaces, and UpdateArticle strips
 * that prefix to match names back to module categories. Summary and body are split by
 * ExtractSummaryFromExtendedContent on the way in and joined with a "<!--more-->" marker by
 * FindAndPlaceSummary on the way out.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Web;
using DotNetNuke;
using DotNetNuke.Entities;
using DotNetNuke.Entities.Content;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Security;
using DotNetNuke.Security.Membership;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Services.Mail;
using System.Collections;

using System.Configuration;
using System.Data.SqlClient;


using ZLDNN.Modules.DNNArticle;


namespace DordeTra
{
    /// <summary>
    /// Holds no fields. Each call creates its own DNN and DNNArticle controllers, so calls share
    /// nothing but what those controllers and the module settings store.
    /// </summary>
    public class metaPostDNNArtilceProvider : IPublishable
    {
        #region Publishable Members

        /// <summary>
        /// The friendly name of the DNNArticle module definition. It keys the upload paths, the
        /// stored redirect URL and the saved images.
        /// </summary>
        public string ProviderKey
        {
            get { return MetaPostServices.GetFriendlyNameFromModuleDefinition("DNNArticle"); }
        }

        public string ManifestFilePath
        {
            get { return "/DesktopModules/DNNArticle/manifests/wlwdnnarticle.xml"; }
        }
        public string LocalizationFilePath
        {
            get { return "/DesktopModules/DNNArticle/App_LocalResources/itcMetaPostDNNArticle"; }
        }
        public string ImageUploadPath
        {
            get { return MetaPostServices.GetProviderImageUploadPath(this.ProviderKey); }
        }
        public string AttachmentUploadPath
        {
            get { return MetaPostServices.GetProviderAttachmentUploadPath(this.ProviderKey); }
        }
        public string SettingsUserControlPath
        {
            // Any read of this property throws, so callers must not ask this provider for a
            // settings control.
            get { throw new NotSupportedException(); }
        }    
        /// <summary>
        /// Takes every module registered for providerKey in the portal and loads its ModuleInfo. It
        /// keeps only DNNArticle.ascx modules where the user holds an edit role or a role from the
        /// AddRoles or ApproveRoles setting. It throws only when no modules are registered at all;
        /// if modules exist but none pass the filter, it returns an empty array.
        /// </summary>
        public ModuleInfoStruct[] GetModulesForUser(UserInfo userInfo, PortalSettings portalSettings, string providerKey)
        {
            ModuleInfoStruct[] modules = null;
            System.Collections.Generic.List<ModuleInfoStruct> filteredModules = new List<ModuleInfoStruct>();

            List<DnnModuleInfoStruct> dnnModules = MetaPostServices.GetModuleInfos(providerKey, portalSettings.PortalId);
            if (dnnModules.Count > 0)
            {
                for (int i = 0; i < dnnModules.Count; i++)
                {
                    ModuleInfoStruct mis = new ModuleInfoStruct();

                    // Retreive Module
                    ModuleController mc = new ModuleController();
                    ModuleInfo dnnModule = mc.GetModule(dnnModules[i].ModuleId, dnnModules[i].TabId, false);

                    // Format Module Title
                    string tabPath;
                    // The tab-module id stands for the module toward the client. Other methods
                    // turn it back into a module id with GetModuleIdByTabModuleId.
                    mis.ModuleLevelId = dnnModules[i].TabModuleId.ToString();
                    // Doubled slashes are collapsed and one leading slash is dropped, so
                    // "//Home//News" becomes "/Home/News" and then "Home/News". A lone "/" is kept
                    // because its length is 1.
                    tabPath = dnnModules[i].TabPath.Replace("//", "/");
                    if (tabPath.Length > 1)
                        if (tabPath.Substring(0, 1) == "/")
                            tabPath = tabPath.Substring(1);
                    mis.ModuleName = dnnModule.ModuleTitle + " (" + tabPath + ")";
                    mis.Url = MetaPostServices.GetRedirectUrl(providerKey, dnnModules[i].TabId);

                    // Both sides are lower-cased, so a difference in the case of the control path
                    // does not drop a module.
                    if (dnnModule.ControlSrc.ToLower() == "DesktopModules/DNNArticle/DNNArticle.ascx".ToLower())
                    {
                        // added add & approver roles
                        if (IsUserPrivileged(userInfo, dnnModule)
                            || IsUserPrivileged(userInfo, "AddRoles", dnnModules[i].ModuleId)
                            || IsUserPrivileged(userInfo, "ApproveRoles", dnnModules[i].ModuleId))
                        {
                            filteredModules.Add(mis);
                        }
                    }

                }

                modules = filteredModules.ToArray();
            }
            else
            {
                throw new MetaPostException("NoModulesForUser", "There are no News Article modules associated with this user account.  Please enter a user account which has been associated with a blog.");
            }

            return modules;
        }
       
        public Item[] GetRecentItems(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, int numberOfItems, RecentItemsRequestType requestType, string providerKey)
        {
            // Authorization runs before any data is read, against the module list built for this
            // user. An exception from GetModulesForUser therefore surfaces here as well.
            MetaPostServices.AuthorizeUser(AuthorizationType.Edit, moduleLevelId, GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

            int intModuleId = MetaPostServices.GetModuleIdByTabModuleId(Convert.ToInt32(moduleLevelId));
            System.Collections.Generic.List<Item> items = new System.Collections.Generic.List<Item>();
            // The page branch returns the user's pages in the module in the controller's order. It
            // stops once the counter reaches numberOfItems, and the check runs after each item is
            // added.
            if (requestType == RecentItemsRequestType.RecentPagesOnly)
            {
               
                ZLDNN.Modules.DNNArticle.DNNArticlePageController controller = new ZLDNN.Modules.DNNArticle.DNNArticlePageController();
                List<ZLDNN.Modules.DNNArticle.DNNArticlePageInfo> RecentPages ;
                RecentPages = controller.GetDNNArticlePageByModule(intModuleId, userInfo.UserID);
                int count = 0;
                foreach (ZLDNN.Modules.DNNArticle.DNNArticlePageInfo ap in RecentPages)
                {
                    Item item = new Item();
                    item.ItemId = ap.ItemId.ToString();
                    item.Title = HtmlUtils.StripTags(HttpUtility.HtmlDecode(ap.Title), false);
                    item.Content = HttpUtility.HtmlDecode(ap.Content);
                    items.Add(item);
                    count++;
                    if (count >= numberOfItems) break;
                }
            }
            else 
            {

                int intRecords = numberOfItems;
                // -1 asks the query for 20 rows; any other value is passed through as the row
                // limit.
                if (intRecords == -1) intRecords = 20;

                ZLDNN.Modules.DNNArticle.DNNArticleController controller = new ZLDNN.Modules.DNNArticle.DNNArticleController();
                System.Collections.Generic.List<ZLDNN.Modules.DNNArticle.DNNArticleInfo> RecentArticles = 
                    controller.GetTopArticlesBySQL(-1, intModuleId.ToString(), "", "UpdateDate desc", intRecords       , ZLDNN.Modules.DNNArticle.DisplayType.Recent, true, -1, false, userInfo.UserID, false, userInfo.UserID, Null.NullDate, Null.NullDate);

                if (RecentArticles.Count > 0)
                {
                    int varCounter = 0;
                    foreach (ZLDNN.Modules.DNNArticle.DNNArticleInfo dni in RecentArticles)
                    {
                        // Authors see only their own articles, while users in the module's
                        // ApproveRoles see every article returned. PageOrder is the position
                        // within this filtered list, starting at "0".
                        if (dni.CreatedByUser == userInfo.UserID || (IsUserPrivileged(userInfo, "ApproveRoles", intModuleId)))
                        {
                            Item item = new Item();
                            item.ItemId = dni.ItemId.ToString();
                            item.Title = HtmlUtils.StripTags(HttpUtility.HtmlDecode(dni.Title), false);
                            item.Content = HttpUtility.HtmlDecode(dni.Content);
                            item.DateCreated = dni.CreatedDate;
                            item.StartDate = dni.PublishDate;
                            item.Summary = dni.Description;
                            item.SeoFriendlyTitle = dni.SEOTitle;
                            item.PageOrder = varCounter.ToString();
                            items.Add(item);

                            varCounter++;
                            if (varCounter >= numberOfItems) break;
                        }
                    }
                }
                else
                {
                    // The query returned no rows. When rows exist but none pass the author or
                    // approver filter, an empty array is returned instead.
                    throw new MetaPostException("RecentPostsError", "There are no Articles associated with this user account.  Please enter a user account which has been associated with a DNNArticle.");
                }
            }

            return items.ToArray();
        }
        
        public Item GetItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
        {
            Item item = new Item();

            if (itemType == ItemType.Post)
            {

                // The module is resolved from the article id itself, so the caller's module choice
                // plays no part in reading a post.
                int intModuleId = Convert.ToInt32(GetModuleIdFromItemId(itemId, portalSettings.PortalId));
                
                ZLDNN.Modules.DNNArticle.DNNArticleController controller =  new ZLDNN.Modules.DNNArticle.DNNArticleController();
                ZLDNN.Modules.DNNArticle.DNNArticleInfo a = controller.GetDNNArticle(intModuleId, Convert.ToInt32(itemId));
                item.Title = HttpUtility.HtmlDecode(a.Title);
                item.Content = HttpUtility.HtmlDecode(a.Content);
                item.Summary = HttpUtility.HtmlDecode(a.Description);
                item.Keywords = a.SEOTags;
                item.SeoFriendlyTitle = a.SEOTitle;
                item.DateCreated = a.CreatedDate;
                item.StartDate = a.PublishDate;
                item.ItemId = a.ItemId;

                UserController uc = new UserController();
                UserInfo author = uc.GetUser(portalSettings.PortalId, a.CreatedByUser);
                // Falls back to an empty string when the creator can no longer be loaded.
                item.AuthorId = (author == null) ? string.Empty : author.DisplayName;

                ZLDNN.Modules.DNNArticle.ArticleAssignedCategoriesController controllerAssignedCategories = new ZLDNN.Modules.DNNArticle.ArticleAssignedCategoriesController();
                List<ZLDNN.Modules.DNNArticle.CategoryInfo> acCategories = controllerAssignedCategories.GetArticleCategoriesByArticleID(a.ItemId);


                //set a number of or before
                ZLDNN.Modules.DNNArticle.CategoryController controllerCat = new ZLDNN.Modules.DNNArticle.CategoryController();
                // Numbers every category of the module from 1 in controller order, padded to the
                // width of the count. With 12 categories, the third one, "Sports.News", becomes "
                // 3 Sports News", and the Trim below turns it into "3 Sports News". UpdateArticle
                // later strips everything up to the first space, so the name still matches.
                ArrayList RecentCategories =  controllerCat.GetByModules(intModuleId,false ,true);
                int i = 1;
                foreach (ZLDNN.Modules.DNNArticle.CategoryInfo c in RecentCategories)
                {

                    c.Title =  i.ToString().PadLeft( RecentCategories.Count.ToString().Length) + " " + c.Title.Replace(".", " ");
                    c.Title =c.Title.Trim();
                    i++;

                    // An assigned category takes the numbered title by matching ItemID. One that
                    // is not in the module list keeps its raw title.
                    foreach (ZLDNN.Modules.DNNArticle.CategoryInfo AssignedCategory in acCategories)
                    {
                        if (AssignedCategory.ItemID == c.ItemID)
                        {
                            AssignedCategory.Title = c.Title;
                        }

                    }

                }

                // Category names go out in the order of the article's assignments, not the
                // module's order.
                item.Categories = new string[acCategories.Count];

                int count = 0;
                foreach (ZLDNN.Modules.DNNArticle.CategoryInfo c in acCategories)
                {
                    item.Categories.SetValue(c.Title, count);
                    count++;
                }




                // Joins summary and body so the client sees both in one content field.
                FindAndPlaceSummary(ref item);
            }
            else
            {
                // A page's ParentId is filled with the parent article's title.
                item.ItemType = ItemType.Page;

                ZLDNN.Modules.DNNArticle.DNNArticlePageController controller = new ZLDNN.Modules.DNNArticle.DNNArticlePageController();

                ZLDNN.Modules.DNNArticle.DNNArticlePageInfo dnnArticlePage = controller.GetDNNArticlePage(Convert.ToInt32(itemId));
               
                

                item.Content = HttpUtility.HtmlDecode(dnnArticlePage.Content);
                // PageOrder carries the stored page number as text.
                item.PageOrder = dnnArticlePage.Page.ToString();
                item.ItemId = Convert.ToInt32(itemId);
                item.Title = HttpUtility.HtmlDecode(dnnArticlePage.Title);

                ZLDNN.Modules.DNNArticle.DNNArticleController controllerParent = new ZLDNN.Modules.DNNArticle.DNNArticleController();
                ZLDNN.Modules.DNNArticle.DNNArticleInfo wpParentEntry = controllerParent.GetDNNArticleByItemID(dnnArticlePage.ArticleID);
                item.ParentId = wpParentEntry.Title;
            }

            return item;
        }

        /// <summary>
        /// Adds the item.
        /// </summary>
        /// <param name="moduleLevelId"></param>
        /// <param name="item">The item to be added.</param>
        /// <param name="userInfo">The user info</param>
        /// <param name="portalSettings"></param>
        /// <returns>itemId;postid of the post</returns>
        public string NewItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
        {
            MetaPostServices.AuthorizeUser(AuthorizationType.Edit, moduleLevelId, GetModulesForUser(userInfo, portalSettings, this.ProviderKey));
            // The image list is taken before the summary split. It is saved only at the end,
            // because SaveItemImages needs the id the save returns.
            List<string> itemImages = MetaPostServices.GetImageListFromItem(ref item);
            ExtractSummaryFromExtendedContent(ref item);

            int intModuleId = MetaPostServices.GetModuleIdByTabModuleId(Convert.ToInt32(moduleLevelId));

            // With id "-1", UpdateArticle takes its create path. UpdatePage looks up page -1 and
            // creates a new page when none is found.
            item.ItemId = "-1";
            int itemNewId;
            
            if (item.ItemType == ItemType.Post)
            {
                itemNewId = UpdateArticle(item, intModuleId, userInfo, portalSettings.Email);
            }
            else
            {
                // A page needs a parent article id; an empty value or "0" counts as missing.
                if (String.IsNullOrEmpty(item.ParentId) || item.ParentId == "0")
                {
                    throw new MetaPostException("PageParentRequired", "A page parent is required.  In Windows Live Writer, the Page Parent dropdown appears in the bottom left part of the screen.");
                }
                itemNewId = UpdatePage(item);
            }
            if (item.ItemType == ItemType.Post)
            {
                ModuleController modCon = new ModuleController();
                // The tab is found from the module alone, with Null.NullInteger as the tab id. The
                // article URL is built from selectedmoduleid, smid and ArticleId, then stored
                // through SetTempInstallUrl under the provider key.
                ModuleInfo modInfo = modCon.GetModule(intModuleId, Null.NullInteger, false);
                int iTabId = modInfo.TabID;
                string strURL = Globals.NavigateURL(iTabId, string.Empty, new string[] { "selectedmoduleid=" + intModuleId  , "smid=" + intModuleId  , "ArticleId=" + itemNewId  });
                MetaPostServices.SetTempInstallUrl(ProviderKey, strURL);
            }
            MetaPostServices.SaveItemImages(itemNewId, itemImages, this.ProviderKey, portalSettings, userInfo.UserID);
            return itemNewId.ToString();
        }
        /// <summary>
        /// The module is taken from the stored article, not from moduleLevelId. AuthorizeArticle
        /// throws before any write when the user may not change the item.
        /// </summary>
        public bool EditItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
        {
            List<string> itemImages = MetaPostServices.GetImageListFromItem(ref item);
            string strModuleId = GetModuleIdFromItemId((string)item.ItemId, portalSettings.PortalId);
            ExtractSummaryFromExtendedContent(ref item);
            if (item.ItemType == ItemType.Post)
            {
                AuthorizeArticle((string)item.ItemId, item.ItemType, null, userInfo, portalSettings);
                UpdateArticle(item, Convert.ToInt32(strModuleId), userInfo, portalSettings.Email);
            }
            else
            {
                if (String.IsNullOrEmpty(item.ParentId) || item.ParentId == "0")
                {
                    throw new MetaPostException("PageParentRequired", "A page parent is required.  In Windows Live Writer, the Page Parent dropdown appears in the bottom left part of the screen.");
                }
                // The parent id is passed so that a page not yet stored is checked against the
                // article it will belong to.
                AuthorizeArticle((string)item.ItemId, item.ItemType, item.ParentId, userInfo, portalSettings);
                UpdatePage(item);
            }
            if (item.ItemType == ItemType.Post)
            {
                ModuleController modCon = new ModuleController();
                ModuleInfo modInfo = modCon.GetModule(Convert.ToInt32(strModuleId), Null.NullInteger, false);
                int iTabId = modInfo.TabID;
                string strURL = Globals.NavigateURL(iTabId, string.Empty, new string[] { "selectedmoduleid=" + strModuleId, "smid=" + strModuleId, "ArticleId=" + item.ItemId });
                MetaPostServices.SetTempInstallUrl(ProviderKey, strURL);
            }
            // Images are saved under the item's existing id, whether it is a post or a page.
            MetaPostServices.SaveItemImages(Convert.ToInt32(item.ItemId), itemImages, this.ProviderKey, portalSettings, userInfo.UserID);
            return true;
        }
        public bool DeleteItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
        {
            // Passing "0" as parentId means a page id with no stored page is looked up as article
            // "0".
            AuthorizeArticle(itemId, itemType, "0", userInfo, portalSettings);

            if (itemType == ItemType.Post)
            {
                ZLDNN.Modules.DNNArticle.DNNArticleController controller = new ZLDNN.Modules.DNNArticle.DNNArticleController();
                // The owning module is looked up again from the article id, because the delete
                // call needs it.
                int iModuleID = controller.GetDNNArticleModuleIDByItemID(Int32.Parse(itemId));
                controller.DeleteDNNArticle(iModuleID  ,Convert.ToInt32(itemId));
            }
            else
            {
                ZLDNN.Modules.DNNArticle.DNNArticlePageController controller = new ZLDNN.Modules.DNNArticle.DNNArticlePageController();
                controller.DeleteDNNArticlePage(Convert.ToInt32(itemId));
            }

            return true;
        }

        /// <summary>
        /// Maps the module's categories to flat entries with no parent and no URLs, numbered like
        /// GetItem does. No Trim is applied here: with 9 categories the width is 1, giving "1
        /// Local", and with 10 it is 2, giving " 1 Local". UpdateArticle trims before stripping the
        /// prefix, so both forms match.
        /// </summary>
        public ItemCategoryInfo[] GetCategories(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings)
        {
            int intModuleId = MetaPostServices.GetModuleIdByTabModuleId(Convert.ToInt32(moduleLevelId));

            System.Collections.Generic.List<ItemCategoryInfo> categories = new System.Collections.Generic.List<ItemCategoryInfo>();

            ZLDNN.Modules.DNNArticle.CategoryController controller = new ZLDNN.Modules.DNNArticle.CategoryController();

            ArrayList RecentCategories = controller.GetByModules(intModuleId  ,false  ,true);
            int i = 1;
            ItemCategoryInfo category;
            string res;
            foreach (ZLDNN.Modules.DNNArticle.CategoryInfo c in RecentCategories)
            {
                category = new ItemCategoryInfo();
                category.CategoryId = c.ItemID;

                res =   i.ToString().PadLeft( RecentCategories.Count.ToString().Length);
                category.CategoryName = res + " " +c.Title .Replace(".", " ");
                category.Description = res + " " +c.Title.Replace(".", " ");

                i++;  
                category.HtmlUrl = "";
                category.RssUrl = "";
                category.ParentId = 0;
                categories.Add(category);
            }

            return categories.ToArray();
        }
        /// <summary>
        /// Returns true without storing anything. Category links are written by UpdateArticle from
        /// item.Categories when the post is saved.
        /// </summary>
        public bool SetItemCategories(string itemId, ItemCategory[] itemCategories, UserInfo userInfo, PortalSettings portalSettings)
        {
            return true;
           
        }
        /// <summary>
        /// Numbers titles the same way as GetCategories, without trimming, and lists the article's
        /// assigned categories. An entry is marked primary when its id equals the article's
        /// CategoryID.
        /// </summary>
        public ItemCategory[] GetItemCategories(string itemId, UserInfo userInfo, PortalSettings portalSettings)
        {
            System.Collections.Generic.List<ItemCategory> itemCategories = new System.Collections.Generic.List<ItemCategory>();
            int intModuleId = Convert.ToInt32(GetModuleIdFromItemId(itemId, portalSettings.PortalId));
            ZLDNN.Modules.DNNArticle.DNNArticleController controller = new ZLDNN.Modules.DNNArticle.DNNArticleController();
            ZLDNN.Modules.DNNArticle.DNNArticleInfo a = controller.GetDNNArticle(intModuleId, Convert.ToInt32(itemId));

            ZLDNN.Modules.DNNArticle.ArticleAssignedCategoriesController controllerAssignedCategories = new ZLDNN.Modules.DNNArticle.ArticleAssignedCategoriesController();
            List<ZLDNN.Modules.DNNArticle.CategoryInfo> acCategories = controllerAssignedCategories.GetArticleCategoriesByArticleID(a.ItemId);

            //set a number of or before
            ZLDNN.Modules.DNNArticle.CategoryController controllerCat = new ZLDNN.Modules.DNNArticle.CategoryController();
            ArrayList RecentCategories = controllerCat.GetByModules(intModuleId , false, true);
            int i = 1;
            foreach (ZLDNN.Modules.DNNArticle.CategoryInfo c in RecentCategories)
            {

                c.Title = i.ToString().PadLeft(RecentCategories.Count.ToString().Length) + " " + c.Title.Replace(".", " ");

                i++;

                foreach (ZLDNN.Modules.DNNArticle.CategoryInfo AssignedCategory in acCategories)
                {
                    if (AssignedCategory.ItemID == c.ItemID)
                    {
                        AssignedCategory.Title = c.Title;
                    }

                }

            }
        


            ItemCategory itemCategory;
            foreach (ZLDNN.Modules.DNNArticle.CategoryInfo c in acCategories)
            {
                itemCategory = new ItemCategory();
                itemCategory.CategoryId = c.ItemID.ToString();
                itemCategory.CategoryName = c.Title;
                if (a.CategoryID == c.ItemID)
                {
                    itemCategory.IsPrimary = true;
                }
                else
                {
                    itemCategory.IsPrimary = false;
                }
                itemCategories.Add(itemCategory);
            }

            return itemCategories.ToArray();
        }
        public int NewCategory(string moduleLevelId, NewItemCategory category, UserInfo userInfo, PortalSettings portalSettings)
        {
            // Category creation is refused on every call.
            throw new MetaPostException("FeatureNotImplemented", "This feature is currently not implemented.");
          
        }
        #endregion

        /// <summary>
        /// Returns the module that owns the article, as text. Int32.Parse throws on an id that is
        /// not numeric.
        /// </summary>
        private string GetModuleIdFromItemId(string itemId, int portalId)
        {
          
            int moduleId;
            ZLDNN.Modules.DNNArticle.DNNArticleController controller = new ZLDNN.Modules.DNNArticle.DNNArticleController();
            moduleId = controller.GetDNNArticleModuleIDByItemID(Int32.Parse(itemId));
            
            return moduleId.ToString();
        }
        /// <summary>
        /// Throws unless the user may work with the article (for a page, the page's article, or the
        /// parent of a page not stored yet): it is in one of the user's modules, and the user wrote it
        /// or approves there, as the recent articles list it.
        /// </summary>
        private void AuthorizeArticle(string itemId, ItemType itemType, string parentId, UserInfo userInfo, PortalSettings portalSettings)
        {
            if (itemType != ItemType.Post)
            {
                ZLDNN.Modules.DNNArticle.DNNArticlePageInfo page = new ZLDNN.Modules.DNNArticle.DNNArticlePageController().GetDNNArticlePage(Convert.ToInt32(itemId));
                // When no page exists under this id, the given parentId is used as the article id.
                // DeleteItem passes "0" and EditItem passes the client's parent.
                itemId = (page == null) ? parentId : page.ArticleID.ToString();
            }
            string strModuleId = GetModuleIdFromItemId(itemId, portalSettings.PortalId);
            // The article's own module must be among the user's modules. The author-or-approver
            // check follows only after this passes.
            MetaPostServices.AuthorizeUser(AuthorizationType.PermissionToEdit, strModuleId, GetModulesForUser(userInfo, portalSettings, this.ProviderKey));
            ZLDNN.Modules.DNNArticle.DNNArticleInfo a = new ZLDNN.Modules.DNNArticle.DNNArticleController().GetDNNArticle(Convert.ToInt32(strModuleId), Convert.ToInt32(itemId));
            if (a.CreatedByUser != userInfo.UserID && !IsUserPrivileged(userInfo, "ApproveRoles", Convert.ToInt32(strModuleId)))
            {
                throw new MetaPostException("NotAuthorized", "The user is not authorized to work with this article.");
            }
        }
        /// <summary>
        /// Id -1 builds a new article; any other id loads the stored one and overwrites its fields
        /// from the item. Returns the article's id, and then sends any notification and rewrites
        /// category links for that id.
        /// </summary>
        private int UpdateArticle(Item item, int moduleId, UserInfo userInfo, string email)
        {
            ZLDNN.Modules.DNNArticle.DNNArticleController controller = new ZLDNN.Modules.DNNArticle.DNNArticleController();
           
            int itemNewId;
            ZLDNN.Modules.DNNArticle.DNNArticleInfo dnnArticleInfo;

            if (Convert.ToInt32(item.ItemId) == -1)
            {
                dnnArticleInfo = new ZLDNN.Modules.DNNArticle.DNNArticleInfo();
            }
            else
            {

                dnnArticleInfo = controller.GetDNNArticle(moduleId, Convert.ToInt32(item.ItemId));
            }

          
            dnnArticleInfo.ItemId = item.ItemId.ToString() == "-1"
                ? -1
                : Convert.ToInt32(item.ItemId);
            // CategoryID is reset to -1 on every save through this method.
            dnnArticleInfo.CategoryID = -1;
            
            dnnArticleInfo.Title = item.Title; 
            dnnArticleInfo.Content = item.Content;
            dnnArticleInfo.Description =item.Summary;
            dnnArticleInfo.SEOTitle = item.SeoFriendlyTitle;
            dnnArticleInfo.SEOTags = item.Keywords;
            // The item's keywords fill both the SEO tags and the tags.
            dnnArticleInfo.Tags = item.Keywords ;

            dnnArticleInfo.UpdateDate= DateTime.Now;
            if (dnnArticleInfo.ItemId == -1) dnnArticleInfo.Clicks = 0;
            // Approval is recomputed on every save, from the module's AutoApprove setting or the
            // user's ApproveRoles membership.
            dnnArticleInfo.IsApproved= IsApprove(userInfo, moduleId);
            dnnArticleInfo.ModuleId= moduleId;
             
            
           

            if (dnnArticleInfo.ItemId == -1)
            {  
                dnnArticleInfo.CreatedByUser =userInfo.UserID;
                dnnArticleInfo.CreatedDate = DateTime.Now;
                // A new article without a start date is published at its creation time. The update
                // branch below keeps the stored publish date unless a start date is sent.
                if (!Null.IsNull(item.StartDate))
                {
                    dnnArticleInfo.PublishDate = item.StartDate;
                }
                else
                {
                    dnnArticleInfo.PublishDate = dnnArticleInfo.CreatedDate;
                }
                
                itemNewId = controller.AddDNNArticle(dnnArticleInfo);
            }
            else
            {
                if (!Null.IsNull(item.StartDate))
                {
                    dnnArticleInfo.PublishDate = item.StartDate;
                }

                controller.UpdateDNNArticle(dnnArticleInfo);
                itemNewId = dnnArticleInfo.ItemId;
            }

            // Runs after every create or update, when the module's IsSendEmail setting is true.
            SendEmail(dnnArticleInfo, moduleId, email);

            //Get Categories
            ZLDNN.Modules.DNNArticle.CategoryController controllerCat = new ZLDNN.Modules.DNNArticle.CategoryController();
            ArrayList pCategories = controllerCat.GetByModules(moduleId, false, true);

            //Clear out previous categories
            ZLDNN.Modules.DNNArticle.ArticleAssignedCategoriesController controllerAssignedCategories = new ZLDNN.Modules.DNNArticle.ArticleAssignedCategoriesController();

            string Cat;
            // With categories sent, every link from this article to any module category is deleted
            // first, then each name is matched and linked. Names that match nothing are skipped.
            // With none sent, only the first module category is added and existing links are left
            // in place.
            if (item.Categories.Length > 0)
            {
                foreach (ZLDNN.Modules.DNNArticle.CategoryInfo wpCategory in pCategories)
                {
                 
                    controllerAssignedCategories.Delete(wpCategory.ItemID,  itemNewId);
                     

                }

                foreach (string wpCategory in item.Categories)
                {
                    Cat = wpCategory.Trim();
                    // Drops the ordinal prefix up to the first space. "3 Sports News" has its
                    // first space at index 1, so it becomes "Sports News", which is compared with
                    // each module title after dots become spaces and the result is trimmed.
                    Cat = Cat.Substring(Cat.IndexOf(" ") + 1, Cat.Length - Cat.IndexOf(" ") - 1).Trim();
                    foreach (ZLDNN.Modules.DNNArticle.CategoryInfo wpCategory2 in pCategories)
                    {
                        if (wpCategory2.Title.Replace(".", " ").Trim() == Cat)
                        {
                            ZLDNN.Modules.DNNArticle.ArticleAssignedCategoriesInfo dnnArticleCategories = new ZLDNN.Modules.DNNArticle.ArticleAssignedCategoriesInfo();

                            dnnArticleCategories.ArticleID = itemNewId;
                            dnnArticleCategories.CategoryID = wpCategory2.ItemID;
                            controllerAssignedCategories.AddDNNArticleCategories(dnnArticleCategories);
                            break;
                        }
                    }
                }

            }
            else
            {
                //there is no category and publish it to default
                if (pCategories.Count > 0)
                { 
                    ZLDNN.Modules.DNNArticle.ArticleAssignedCategoriesInfo dnnArticleCategories = new ZLDNN.Modules.DNNArticle.ArticleAssignedCategoriesInfo();

                    dnnArticleCategories.ArticleID = itemNewId;
                    dnnArticleCategories.CategoryID = ((ZLDNN.Modules.DNNArticle.CategoryInfo)(pCategories[0])).ItemID;
                    controllerAssignedCategories.AddDNNArticleCategories(dnnArticleCategories);
                }
            }

            return itemNewId;
        }
        /// <summary>
        /// Creates a page when none is stored under the item's id; only a new page takes its
        /// article from ParentId. An empty or "0" PageOrder gives a new page the article's last
        /// page number plus one and leaves an existing page's number alone. Any other value is used
        /// as the page number.
        /// </summary>
        private int UpdatePage(Item item)
        {
 
            ZLDNN.Modules.DNNArticle.DNNArticlePageController dnnArticlePageController = new ZLDNN.Modules.DNNArticle.DNNArticlePageController();

            ZLDNN.Modules.DNNArticle.DNNArticlePageInfo dnnArticlePageObject = dnnArticlePageController.GetDNNArticlePage(Convert.ToInt32(item.ItemId));

            if (dnnArticlePageObject == null)
            {
                dnnArticlePageObject = new ZLDNN.Modules.DNNArticle.DNNArticlePageInfo();
                dnnArticlePageObject.ItemId = -1;
            }
            if (dnnArticlePageObject.ItemId == -1)
            {
                dnnArticlePageObject.ArticleID = Convert.ToInt32(item.ParentId);
            }
            if ((String.IsNullOrEmpty(item.PageOrder)) || (item.PageOrder == "0"))
            {
                if (dnnArticlePageObject.ItemId == -1)
                {
                    dnnArticlePageObject.Page = dnnArticlePageController.GetLastPageNumber(Convert.ToInt32(dnnArticlePageObject.ArticleID)) + 1;
                }
            }
            else
            {
                dnnArticlePageObject.Page = Convert.ToInt32(item.PageOrder);
            }
            dnnArticlePageObject.Title = item.Title;
            // An empty body falls back to the summary. ExtractSummaryFromExtendedContent moves
            // plain content into the summary when there is no summary or extended content, so a
            // page sent as just "Body" is stored from Summary.
            if (item.Content == "")
            {
                dnnArticlePageObject.Content = item.Summary;
            }
            else { dnnArticlePageObject.Content = item.Content; }
            if (dnnArticlePageObject.ItemId == -1)
            {
                dnnArticlePageObject.ItemId = dnnArticlePageController.AddDNNArticlePage(dnnArticlePageObject);
            }
            else
            {
                dnnArticlePageController.UpdateDNNArticlePage(dnnArticlePageObject);
            }
            return dnnArticlePageObject.ItemId;
        }

        /// <summary>
        /// Mails "CategoryName:Title" as HTML from the given address. It goes to the module's Email
        /// setting, or back to that same address when the setting is missing, with the EmailSubject
        /// setting or "New Article" as the subject.
        /// </summary>
        private void SendEmail(ZLDNN.Modules.DNNArticle.DNNArticleInfo obj, int moduleId, String email)
        {
            if (IsEmail(moduleId))
            {
                string strBody = obj.CategoryName + ":" + obj.Title;
                
                Mail.SendMail(email, EmailTo(moduleId, email), "", "", MailPriority.Normal, EmailSubject(moduleId),
                                     MailFormat.Html, Encoding.UTF8, strBody, "", "",
                                     "", "", "");

            }

        }
        private bool IsApprove(UserInfo userInfo, int moduleId)
        {
            bool blnRtn;

            blnRtn = false;
            Hashtable settings = PortalSettings.GetModuleSettings(moduleId);
            if (settings.Contains("AutoApprove"))
            {
               
                // TryParse leaves the result false when the setting is not a boolean string.
                bool.TryParse(Convert.ToString(settings["AutoApprove"]), out blnRtn);

            }
            

     

            blnRtn = blnRtn || IsUserPrivileged(userInfo, "ApproveRoles", moduleId);

            return blnRtn;
        }
        /// <summary>
        /// Splits the module's edit roles on ';' and stops at the first match. Split always yields
        /// at least one entry, so a super user always passes.
        /// </summary>
        private bool IsUserPrivileged(UserInfo userInfo, ModuleInfo dnnModuleInfo)
        {
            bool Value = false;
            string AuthorizedRoles = dnnModuleInfo.AuthorizedEditRoles;
            foreach (string role in AuthorizedRoles.Split(';'))
            {
                if (userInfo.IsSuperUser || userInfo.IsInRole(role))
                {
                    Value = true;
                    break;
                }
            }
            return Value;
        }
        /// <summary>
        /// Callers pass module ids here. Roles come from the named module setting; when that
        /// setting is absent, only super users pass.
        /// </summary>
        private bool IsUserPrivileged(UserInfo userInfo, string roleGroup, int moduleLevelId)
        {
            bool blnValue = false;
            Hashtable settings = PortalSettings.GetModuleSettings(moduleLevelId);
            if (settings.Contains(roleGroup))
            {
                string roles = settings[roleGroup].ToString();
                foreach (string role in roles.Split(';'))
                {
                    if (userInfo.IsSuperUser || userInfo.IsInRole(role))
                    {
                        blnValue = true;
                        break;
                    }
                }
            }
            else if (userInfo.IsSuperUser)
            {
                blnValue = true;
            }

            return blnValue;
        }

       

        #region DNN Setting Object Models
        /// <summary>
        /// Returns null when the key is missing, which the helpers below treat as using their
        /// defaults.
        /// </summary>
        private string GetSettingValue(int moduleid, string key)
        {

            Hashtable settings = PortalSettings.GetModuleSettings(moduleid);
            if (settings.Contains(key))
            {
                return settings[key].ToString();

            }

            return null;

        }
        private bool IsEmail(int moduleid)
        {

            string varResult = GetSettingValue(moduleid, "IsSendEmail");
            // bool.Parse throws on any stored value other than true or false, so a malformed
            // setting fails the save that sends the email.
            return ((varResult != null) && bool.Parse(varResult));
        }

        private string EmailSubject(int moduleid)
        {
            string varResult = GetSettingValue(moduleid, "EmailSubject");
            if (varResult != null)
                return varResult;
            else
                return "New Article";
        }
        private string EmailTo(int moduleid, string def)
        {
            string varResult = GetSettingValue(moduleid, "Email");
            if (varResult != null)
                return varResult;
            else
                return def;
        }
        #endregion

        #region From metaPostDotNetBlogProvider
        /// <summary>
        /// With extended content, the main content becomes the summary and the extended part
        /// becomes the body. With neither a summary nor extended content, all content moves to the
        /// summary and the body is emptied. For example, Content "Hi" with nothing else ends as
        /// Summary "Hi" and Content "".
        /// </summary>
        private void ExtractSummaryFromExtendedContent(ref Item item)
        {
            if (!string.IsNullOrEmpty(item.ExtendedContent))
            {
                item.Summary = item.Content;
                item.Content = item.ExtendedContent;
            }
            if (string.IsNullOrEmpty(item.Summary) && string.IsNullOrEmpty(item.ExtendedContent))
            {
                item.Summary = item.Content;
                item.Content = string.Empty;
            }
        }
        /// <summary>
        /// Puts the summary in front of the body with the marker and clears the summary. Summary
        /// "Intro" and Content "Rest" become "Intro&lt;!--more--&gt;Rest", and the marker is added
        /// even when the summary is empty.
        /// </summary>
        private void FindAndPlaceSummary(ref Item item)
        {
             item.Content =   item.Summary + "<!--more-->" + item.Content;
            item.Summary = "";
        }
        #endregion
    }
}
