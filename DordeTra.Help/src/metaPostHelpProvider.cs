/*
 * Connects DotNetNuke Help module tutorials to the MetaPost publishing layer through IPublishable,
 * so a client can list, read, create, edit and delete tutorials and manage the categories linked
 * to them. Public methods first turn the incoming id into a module id, either from a tab module id
 * or by looking up a stored item. They then pass that id to MetaPostServices.AuthorizeUser along
 * with the user's modules, and do the work through HelpController and CategoryController. Creating
 * and editing both go through UpdateHelp, which maps an Item onto a TutorialInfo, matches category
 * names against the active categories of the Category module that GetCategoryModuleID finds, saves
 * the tutorial, and then syncs its category links with UpdateItemCategories. Images are pulled
 * from the item before saving and stored afterwards under the tutorial id.
 */
using System;
using System.Collections.Generic;
using System.Text;

using DotNetNuke;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Modules.Help;
using DotNetNuke.Data;
using DotNetNuke.Entities.Content;
using DotNetNuke.Entities.Content.Common;
using DotNetNuke.Entities.Tabs;
using System.Data;
using DotNetNuke.Entities.Modules;
using System.Web;
using System.Collections;
using DotNetNuke.Common.Utilities;

namespace DordeTra
{
    /// <summary>
    /// Help-module implementation of IPublishable; it keeps no fields, so every call builds its own
    /// controllers and reads the current request only inside GetCategoryModuleID.
    /// </summary>
    public class metaPostHelpProvider 
     : IPublishable
    {

        public string ProviderKey
        {
            get
            {
                // The key comes from the friendly name of the "Help" module definition, and both
                // upload paths below are looked up with it.
                return MetaPostServices.GetFriendlyNameFromModuleDefinition("Help");
            }
        }

		public string ManifestFilePath
		{
			get
			{
				return "/DesktopModules/itcMetaPost/manifests/wlwHelp.xml";
			}
		}

		public string LocalizationFilePath
		{
			get
			{
				return "/DesktopModules/itcMetaPost/App_LocalResources/itcMetaPostHelp";
			}
		}

        public string ImageUploadPath
        {
            get
            {
                // Resolved through MetaPostServices per provider key, so changing ProviderKey also
                // changes where images go.
                return MetaPostServices.GetProviderImageUploadPath(ProviderKey);
            }
        }

        public string AttachmentUploadPath
        {
            get
            {
                return MetaPostServices.GetProviderAttachmentUploadPath(ProviderKey);
            }
        }

        public string SettingsUserControlPath
        {
            get
            {
                // Reading this property always throws a "FeatureNotImplemented" MetaPostException,
                // so callers must not touch it for this provider.
                throw new MetaPostException("FeatureNotImplemented", "This feature is currently not implemented.");
            }
        }

        #region Public Interface Methods

        /// <summary>
        /// Uses the providerKey argument rather than the ProviderKey property; every caller in this
        /// class passes this.ProviderKey.
        /// </summary>
        public ModuleInfoStruct[] GetModulesForUser(DotNetNuke.Entities.Users.UserInfo userInfo, DotNetNuke.Entities.Portals.PortalSettings portalSettings, string providerKey)
        {
            return MetaPostServices.GetModulesForUser(providerKey, userInfo.UserID, portalSettings.PortalId);
        }

        /// <summary>
        /// moduleLevelId is a tab module id and is converted to a module id before tutorials are
        /// fetched. At most numberOfItems tutorials are returned, in the order GetByModules gives
        /// them.
        /// </summary>
        public Item[] GetRecentItems(string moduleLevelId, DotNetNuke.Entities.Users.UserInfo userInfo, DotNetNuke.Entities.Portals.PortalSettings portalSettings, int numberOfItems, RecentItemsRequestType requestType, string providerKey)
        {
            MetaPostServices.AuthorizeUser(AuthorizationType.New, moduleLevelId, GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

            int moduleId = MetaPostServices.GetModuleIdByTabModuleId(Convert.ToInt32(moduleLevelId));

            List<Item> items = new List<Item>();

            HelpController helpController = new HelpController();
            ArrayList helpItems = helpController.GetByModules(moduleId);

            // An empty module is reported as a "RecentPostsError" exception instead of an empty
            // array.
            if (helpItems.Count > 0)
            {
                int count = 0;

                foreach (TutorialInfo helpItem in helpItems)
                {
                    Item item = new Item();
                    item.ItemId = helpItem.TutorialID.ToString();
                    // The title is HTML-decoded and then stripped of tags, while the content is
                    // only decoded, so markup survives in the body but not in the title.
                    item.Title = HtmlUtils.StripTags(HttpUtility.HtmlDecode(helpItem.Title), false);
                    item.Content = HttpUtility.HtmlDecode(helpItem.Description);
                    item.DateCreated = helpItem.LastUpdated;

                    items.Add(item);

                    count++;

                    // The count is checked after each add, so with 10 tutorials and numberOfItems
                    // 3 the loop stops after the third. A numberOfItems of 0 or less still returns
                    // one item, because count is already 1 at the first check.
                    if (count >= numberOfItems)
                    {
                        break;
                    }
                }
            }
            else
            {
                throw (new MetaPostException("RecentPostsError", "There are no Help associated with this user account.  Please enter a user account which has been associated with a blog."));
            }

            return items.ToArray();
        }

        /// <summary>
        /// Looks the tutorial up by numeric id, finds its owning module with a stored procedure,
        /// and checks Update rights on that module. It then maps the fields and fills the category
        /// names through GetItemCategories.
        /// </summary>
        public Item GetItem(string itemId, DotNetNuke.Entities.Users.UserInfo userInfo, DotNetNuke.Entities.Portals.PortalSettings portalSettings, ItemType itemType)
        {
            Item item = new Item();

            HelpController helpController = new HelpController();
            TutorialInfo tutorial;

            tutorial = helpController.Get(Convert.ToInt32(itemId));

            string currentModuleId = GetModuleIdFromItemId(itemId, portalSettings.PortalId);

            MetaPostServices.AuthorizeUser(AuthorizationType.Update, currentModuleId, GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

            item.Title = HttpUtility.HtmlDecode(tutorial.Title);
            item.Content = HttpUtility.HtmlDecode(tutorial.Description);
            // Summary comes from ShortDesc, which UpdateHelp fills from Item.Content, so a saved
            // post's body comes back here as its summary.
            item.Summary = HttpUtility.HtmlDecode(tutorial.ShortDesc);
            item.DateCreated = tutorial.LastUpdated;
            // ItemId is set to the integer TutorialID, unlike GetRecentItems, which stores a
            // string. GetItemCategories gets it back through ToString().
            item.ItemId = tutorial.TutorialID;

            ItemCategory[] itemCategories = this.GetItemCategories(item.ItemId.ToString(), userInfo, portalSettings);

            List<string> categories = new List<string>();

            foreach (ItemCategory c in itemCategories)
            {      
                categories.Add(c.CategoryName);                
            }

            item.Categories = categories.ToArray();
            
            return item;
        }

        /// <summary>
        /// Checks New rights on the target tab module, saves the item as a new tutorial, then
        /// stores its images under the id that comes back. The new id is returned as a string.
        /// </summary>
        public string NewItem(string moduleLevelId, DotNetNuke.Entities.Users.UserInfo userInfo, DotNetNuke.Entities.Portals.PortalSettings portalSettings, Item item)
        {
            MetaPostServices.AuthorizeUser(AuthorizationType.New, moduleLevelId, GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

            // Taken before the save because the item is passed by ref. The returned list can only
            // be saved once the tutorial has an id.
            List<string> imageList = MetaPostServices.GetImageListFromItem(ref item);

            int moduleId = MetaPostServices.GetModuleIdByTabModuleId(Convert.ToInt32(moduleLevelId));

            // "-1" is the marker UpdateHelp tests to choose Add over Update.
            item.ItemId = "-1";
            int itemId = UpdateHelp(item, moduleId, userInfo);

            MetaPostServices.SaveItemImages(itemId, imageList, this.ProviderKey, portalSettings, userInfo.UserID);

            return itemId.ToString();
        }

        /// <summary>
        /// The module comes from the stored tutorial, not from moduleLevelId, so authorization is
        /// checked against the module the tutorial already belongs to.
        /// </summary>
        public bool EditItem(string moduleLevelId, DotNetNuke.Entities.Users.UserInfo userInfo, DotNetNuke.Entities.Portals.PortalSettings portalSettings, Item item)
        {
            List<string> imageList = MetaPostServices.GetImageListFromItem(ref item);

            // The cast needs item.ItemId to hold a string; any other runtime type throws
            // InvalidCastException here.
            string currentModuleId = GetModuleIdFromItemId((string)item.ItemId, portalSettings.PortalId);

            MetaPostServices.AuthorizeUser(AuthorizationType.Update, currentModuleId, GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

            UpdateHelp(item, Convert.ToInt32(currentModuleId), userInfo);            

            MetaPostServices.SaveItemImages(Convert.ToInt32(item.ItemId), imageList, this.ProviderKey, portalSettings, userInfo.UserID);

            return true;
        }
        /// <summary>
        /// Needs Update rights on the owning module. Each category link is deleted before the
        /// tutorial itself.
        /// </summary>
        public bool DeleteItem(string itemId, DotNetNuke.Entities.Users.UserInfo userInfo, DotNetNuke.Entities.Portals.PortalSettings portalSettings, ItemType itemType)
        {
            HelpController helpController = new HelpController();
            int numHelpItemID = Convert.ToInt32(itemId);

            string currentModuleId = GetModuleIdFromItemId(itemId, portalSettings.PortalId);

            MetaPostServices.AuthorizeUser(AuthorizationType.Update, currentModuleId, GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

            int[] categoryIds = helpController.TutorialCategoryList(numHelpItemID);
            foreach (int categoryId in categoryIds)
            {
                helpController.TutorialDeleteCategory(numHelpItemID, categoryId);
            }

            helpController.Delete(numHelpItemID);

            return true;
        }

        /// <summary>
        /// Lists the active categories of the Category module tied to this tab module. HtmlUrl and
        /// RssUrl are left empty, and ParentId is copied from the category's Parent.
        /// </summary>
        public ItemCategoryInfo[] GetCategories(string moduleLevelId, DotNetNuke.Entities.Users.UserInfo userInfo, DotNetNuke.Entities.Portals.PortalSettings portalSettings)
        {
            int moduleId = MetaPostServices.GetModuleIdByTabModuleId(Convert.ToInt32(moduleLevelId));

            List<ItemCategoryInfo> categories = new List<ItemCategoryInfo>();

            CategoryController cat = new CategoryController();

            int categoryModuleID = GetCategoryModuleID(moduleId);

            CategoryInfoCollection categoryInfos = cat.CategoryListActive(categoryModuleID);

            foreach (CategoryInfo categoryInfo in categoryInfos)
            {
                ItemCategoryInfo itemCategory = new ItemCategoryInfo();
                itemCategory.CategoryId = categoryInfo.CategoryID;
                itemCategory.CategoryName = categoryInfo.Name;
                itemCategory.Description = categoryInfo.Description;
                itemCategory.HtmlUrl = "";
                itemCategory.RssUrl = "";
                itemCategory.ParentId = categoryInfo.Parent;

                categories.Add(itemCategory);
            }

            return categories.ToArray();
        }

        #region Item Category Management

        /// <summary>
        /// Checks Update rights on the tutorial's module, then changes its category links to match
        /// itemCategories exactly.
        /// </summary>
        public bool SetItemCategories(string itemId, ItemCategory[] itemCategories, DotNetNuke.Entities.Users.UserInfo userInfo, DotNetNuke.Entities.Portals.PortalSettings portalSettings)
        {
            string currentModuleId = GetModuleIdFromItemId(itemId, portalSettings.PortalId);

            MetaPostServices.AuthorizeUser(AuthorizationType.Update, currentModuleId, GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

            return UpdateItemCategories(itemId, itemCategories);
        }

        /// <summary>
        /// Compares the current links with the requested set in two passes. With current {3,5} and
        /// requested {5,7}, 3 is removed, 7 is added, and 5 is left alone. Matching compares
        /// CategoryId with the integer's decimal string.
        /// </summary>
        private bool UpdateItemCategories(string itemId, ItemCategory[] itemCategories)
        {

            HelpController helpController = new HelpController();
            int[] helpCategories = helpController.TutorialCategoryList(Convert.ToInt32(itemId));
            List<int> addCategories = new List<int>();
            List<int> removeCategories = new List<int>();
            int helpItemId = Convert.ToInt32(itemId);
            bool found;

            foreach (int i in helpCategories)
            {
                found = false;

                foreach (ItemCategory itemCat in itemCategories)
                {
                    if (itemCat.CategoryId == i.ToString())
                    {
                        found = true;
                        break;
                    }
                }

                if (!found)
                {
                    removeCategories.Add(i);
                }
            }

            foreach (ItemCategory itemCat in itemCategories)
            {
                found = false;

                foreach (int i in helpCategories)
                {
                    if (itemCat.CategoryId == i.ToString())
                    {
                        found = true;
                        break;
                    }
                }

                if (!found)
                {
                    addCategories.Add(Convert.ToInt32(itemCat.CategoryId));
                }
            }

            foreach (int i in addCategories)
            {
                // Each new link is given the category's current maximum view order as its sort
                // position.
                int maxsortOrder = helpController.GetMaximumTutorialCategoryViewOrder(i);
                helpController.TutorialAddToCategory(helpItemId, i, maxsortOrder);
            }

            foreach (int i in removeCategories)
            {
                helpController.TutorialDeleteCategory(helpItemId, i);
            }

            // Returns true once both lists are applied. Failures surface only as exceptions from
            // the controller.
            return true;
        }

        /// <summary>
        /// Builds an ItemCategory with id and name for each category linked to the tutorial, making
        /// one CategoryGet call per linked id.
        /// </summary>
        public ItemCategory[] GetItemCategories(string itemId, DotNetNuke.Entities.Users.UserInfo userInfo, DotNetNuke.Entities.Portals.PortalSettings portalSettings)
        {
            List<ItemCategory> itemCategories = new List<ItemCategory>();

            int moduleId = Convert.ToInt32(GetModuleIdFromItemId(itemId, portalSettings.PortalId));

            HelpController helpController = new HelpController();            
            CategoryController cat = new CategoryController();

            TutorialInfo tutorial = helpController.Get(Convert.ToInt32(itemId));

            // A tutorial whose TutorialID is -1 yields an empty array.
            if (tutorial.TutorialID != -1)
            {
                ItemCategory itemCategory;

                int[] categoryIds = helpController.TutorialCategoryList(tutorial.TutorialID);

                foreach (int catId in categoryIds)
                {
                    CategoryInfo catInfo = cat.CategoryGet(catId);
                    itemCategory = new ItemCategory();

                    itemCategory.CategoryId = catInfo.CategoryID.ToString();
                    itemCategory.CategoryName = catInfo.Name;

                    itemCategories.Add(itemCategory);
                }
            }

            return itemCategories.ToArray();
        }
        #endregion

        /// <summary>
        /// Category creation is not offered by this provider; every call throws
        /// "FeatureNotImplemented".
        /// </summary>
        public int NewCategory(string moduleLevelId, NewItemCategory category, DotNetNuke.Entities.Users.UserInfo userInfo, DotNetNuke.Entities.Portals.PortalSettings portalSettings)
        {/* Not implemented*/
            throw new MetaPostException("FeatureNotImplemented", "This feature is currently not implemented.");
        }
        
        #endregion

        #region Private Methods

        /// <summary>
        /// Runs the itcmetapost_help_get_moduleid_by_itemid stored procedure with the item id as
        /// its single parameter; portalId is not passed on. The result is returned as a string
        /// because callers hand it to AuthorizeUser as a module-level id.
        /// </summary>
        private string GetModuleIdFromItemId(string itemId, int portalId)
        {
            int value;
            object[] pValues = new object[] { itemId.ToString() };            
            string qualifiedProcedureName = "itcmetapost_help_get_moduleid_by_itemid";
            
            // Convert.ToInt32 turns a null scalar into 0, so a lookup that finds no rows returns
            // "0".
            value = Convert.ToInt32(DataProvider.Instance().ExecuteScalar(qualifiedProcedureName, pValues));            

            return value.ToString();
        }

        /// <summary>
        /// Maps the item onto a TutorialInfo and resolves its categories. It adds or updates the
        /// tutorial depending on the id, syncs the category links, and returns the tutorial id.
        /// </summary>
        private int UpdateHelp(Item item, int moduleId, DotNetNuke.Entities.Users.UserInfo userInfo)
        {
            HelpController helpController = new HelpController();
            CategoryController cat = new CategoryController();
            int returnValue;

            TutorialInfo help = new TutorialInfo();
            // Only the exact string "-1" marks a new tutorial; any other id must parse as an
            // integer.
            help.TutorialID = item.ItemId.ToString() == "-1" ? -1 : Convert.ToInt32(item.ItemId);
            help.ShortDesc = item.Content;
            // Description takes ExtendedContent when it is present, otherwise Content. So a post
            // with content "A" and no extended content stores "A" in both ShortDesc and
            // Description.
            help.Description = String.IsNullOrEmpty(item.ExtendedContent) ? item.Content : item.ExtendedContent;
            // LastUpdated uses server local time, and GetRecentItems and GetItem report this value
            // as DateCreated.
            help.LastUpdated = DateTime.Now;

            help.Title = item.Title;
            help.ModuleID = moduleId;
            

            int categoryModuleID = GetCategoryModuleID(moduleId);

            CategoryInfoCollection categoryInfos = cat.CategoryListActive(categoryModuleID);

            List<ItemCategory> categories = new List<ItemCategory>();
            ItemCategory itemCategory;

            // Names are matched exactly (case-sensitive) against active category names. Names with
            // no match are dropped without error, and the result follows the category list order.
            if (item.Categories.Length > 0)
            {   
                foreach (CategoryInfo categoryInfo in categoryInfos)
                {
                    foreach (string name in item.Categories)
                    {                        
                        if (categoryInfo.Name == name)
                        {
                            itemCategory = new ItemCategory();

                            itemCategory.CategoryId = categoryInfo.CategoryID.ToString();
                            itemCategory.CategoryName = categoryInfo.Name;

                            categories.Add(itemCategory);

                            break;
                        }
                    }
                }
            }
            else if (item.StyleDetectionPost == true)
            {
                // A style detection post with no categories gets the first active category, or
                // none if the list is empty.
                if (categoryInfos.Count > 0)
                {
                    itemCategory = new ItemCategory();
                    itemCategory.CategoryId = categoryInfos[0].CategoryID.ToString();
                    itemCategory.CategoryName = categoryInfos[0].Name;

                    categories.Add(itemCategory);
                }       
            }
            else
            {
                // Any other post without categories is rejected before anything is saved.
                throw (new MetaPostException("NoCategorySelected", "Please select a category."));
            }

            if (help.TutorialID == -1)
            {
                // Add returns the new tutorial id, which is then used for the category links and
                // the images.
                returnValue = helpController.Add(help);                
            }
            else
            {
                helpController.Update(help);  
                returnValue = help.TutorialID;
            }

            // Runs for both add and update, so an update that resolves to no categories removes
            // every existing link.
            UpdateItemCategories(returnValue.ToString(), categories.ToArray());            
            return returnValue;
        }
        /// <summary>
        /// Finds the Category module whose categories apply to the given Help module, returning 0
        /// if none is found.
        /// </summary>
        private int GetCategoryModuleID(int moduleID)
        {
            int returnValue = 0;

            // Needs a current HttpContext. A "cmid" value in the request takes priority over the
            // database lookup.
            if (HttpContext.Current.Request != null && HttpContext.Current.Request["cmid"] != null)
            {
                returnValue = Convert.ToInt32(HttpContext.Current.Request["cmid"]);
            }
            else
            {
                // Selects the lowest module id among modules whose definition is named 'Category'
                // in the same desktop module as this module's definition and that sit on the same
                // tab. The {databaseOwner}{objectQualifier} tokens are replaced by DotNetNuke's
                // DataProvider.
                StringBuilder SQL = new StringBuilder();
                string strQuery;

                SQL.Append("SELECT Min(m.ModuleID) as ModuleID ");
                SQL.Append("FROM {databaseOwner}{objectQualifier}Modules m1 (nolock) ");
                SQL.Append("	JOIN {databaseOwner}{objectQualifier}TabModules tm1 (nolock) ON tm1.ModuleID = m1.ModuleID ");
                SQL.Append("	JOIN {databaseOwner}{objectQualifier}ModuleDefinitions md1 (nolock) ON md1.ModuleDefID = m1.ModuleDefID ");
                SQL.Append("	JOIN {databaseOwner}{objectQualifier}ModuleDefinitions md2 (nolock) on md2.DesktopModuleID = md1.DesktopModuleID AND md2.FriendlyName = 'Category' ");
                SQL.Append("	JOIN {databaseOwner}{objectQualifier}Modules m (nolock) ON m.ModuleDefID = md2.ModuleDefID ");
                SQL.Append("	JOIN {databaseOwner}{objectQualifier}TabModules tm (nolock) ON tm.ModuleID = m.ModuleID ");
                SQL.Append(" WHERE tm.TabID = tm1.TabID AND m1.ModuleID = " + moduleID.ToString());

                strQuery = SQL.ToString();

                using (IDataReader dr = DataProvider.Instance().ExecuteSQL(strQuery))
                {
                    // An empty result or a NULL minimum leaves the result at 0.
                    if (dr.Read() && !dr.IsDBNull(dr.GetOrdinal("ModuleID")))
                    {
                        returnValue = dr.GetInt32(dr.GetOrdinal("ModuleID"));                            
                    }
                }               
            }

            return returnValue;
        }
        #endregion 

    }
}
