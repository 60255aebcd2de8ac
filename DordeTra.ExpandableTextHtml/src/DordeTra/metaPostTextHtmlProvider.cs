/*
 * Connects the MetaPost publishing interface to an expandable text/HTML module, so a blog client
 * can list, read, create, edit and delete its content. Two kinds of item pass through the same
 * calls. A style item is a whole module: its title is the module title and its HTML is the module
 * setting "ICG_ETH_Header". Any other item is one entry inside a module, handled through
 * ExpandableTextHtmlController; its module comes from the client's ParentId or from a lookup by
 * entry id. A style detection post in NewItem saves the module's old header and title as per-user
 * temporary values before overwriting them, and DeleteItem with a style type writes those values
 * back, so the two calls work as a pair.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Web;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Content;
using ICG.Modules.ExpandableTextHtml.Components;
using MetaPostProvider.TextHtml;

namespace DordeTra
{
    /// <summary>
    /// Summary description for metaPostTextHtmlProvider
    /// </summary>
    public class metaPostTextHtmlProvider : IPublishable
    {
        #region IPublishable Members

        /// <summary>
        /// Looked up on every read. ImageUploadPath, AttachmentUploadPath and every
        /// SetTempInstallUrl call are keyed by this value.
        /// </summary>
        public string ProviderKey
        {
            get
            {
                return MetaPostServices.GetFriendlyNameFromModuleDefinition("ExpandableTextHtml");
            }
        }

        public string ManifestFilePath
        {
            get { return "/DesktopModules/prisaDex/manifests/wlwexpandabletexthtml.xml"; }
        }

        public string LocalizationFilePath
        {
            get { return @"/DesktopModules/prisaDex/App_LocalResources/prisaDexExpandableTextHtml"; }
        }

        public string ImageUploadPath
        {
            get
            {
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
            get { throw new NotImplementedException(); }
        }

        /// <summary>
        /// Always returns exactly one entry, which stands for the whole portal. A portal named
        /// "Main" with key "K" yields the name "Main - K", and the portal id becomes the
        /// ModuleLevelId.
        /// </summary>
        public ModuleInfoStruct[] GetModulesForUser(UserInfo userInfo, PortalSettings portalSettings, string providerKey)
        {
            ModuleInfoStruct[] infos = new ModuleInfoStruct[1];

            ModuleInfoStruct info = new ModuleInfoStruct();
            info.ModuleLevelId = portalSettings.PortalId.ToString();

            info.ModuleName = portalSettings.PortalName + " - " + providerKey;
            info.Url = MetaPostServices.GetRedirectUrl(providerKey, portalSettings.HomeTabId);

            infos[0] = info;

            return infos;
        }

        /// <summary>
        /// For any request type other than StylesOnly, each editable module becomes one item whose
        /// ItemId is the module id. For StylesOnly, each entry of each module becomes an item whose
        /// ItemId is the entry id.
        /// </summary>
        public Item[] GetRecentItems(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings,int numberOfItems,RecentItemsRequestType requestType, string providerKey)
        {
            List<Item> items = new List<Item>();

            int postNumber = 0;

            List<DnnModuleInfoStruct> DnnModules = MetaPostServices.GetEditableModules(providerKey, userInfo.UserID, portalSettings.PortalId);

            // An empty module list raises MetaPostException rather than returning an empty array.
            if (DnnModules.Count > 0)
            {
                foreach (DnnModuleInfoStruct module in DnnModules)
                {
                    if (requestType != RecentItemsRequestType.StylesOnly)
                    {
                        Item item = new Item();

                        item.ItemId = module.ModuleId.ToString();

                        // Collapses double slashes and then drops one leading slash, so
                        // "//Home//About" becomes "/Home/About" and then "Home/About". A lone "/"
                        // is kept as it is.
                        string breadCrumb = module.TabPath.Replace("//", "/");

                        if (breadCrumb.Length > 1)
                            if (breadCrumb.Substring(0, 1) == "/")
                                breadCrumb = breadCrumb.Substring(1);

                        // For LiveWriterItemsAndTemplates, the path is prefixed to the title,
                        // giving "Home/About/Intro" for a module titled "Intro".
                        if (requestType == RecentItemsRequestType.LiveWriterItemsAndTemplates)
                            item.Title = breadCrumb + "/" + module.ModuleTitle;
                        else
                            item.Title = module.ModuleTitle;

                        item.Content = breadCrumb;

                        item.DateCreated = module.CreatedDate;


                        item.Link = Globals.NavigateURL(module.TabId);
                        items.Add(item);

                        postNumber++;
                    }
                    if (requestType == RecentItemsRequestType.StylesOnly)
                    {
                        ExpandableTextHtmlController objController = new ExpandableTextHtmlController();
                        List<ExpandableTextHtmlInfo> infoList = objController.GetExpandableTextHtmls(module.ModuleId, string.Empty);

                        foreach (ExpandableTextHtmlInfo info in infoList)
                        {
                            Item item = new Item();

                            item.ItemId = info.ItemId;
                            item.Title = module.ModuleTitle + " - " + info.Title;
                            item.Content = info.Body;
                            item.DateCreated = info.LastUpdated;
                            item.Link = Globals.NavigateURL(module.TabId);
                            items.Add(item);

                            postNumber++;
                        }
                    }

                    // The count runs across modules but is checked only after a whole module is
                    // done. With numberOfItems 2 and a first module holding 3 entries, all 3 are
                    // returned. A value of -1 means no limit.
                    if (postNumber >= numberOfItems && numberOfItems != -1) { break; }
                }
            }
            else
            {
                // there are no Expandable TextHtml modules for this user.
                throw new MetaPostException("NoModulesForUser", "There are no News Article modules associated with this user account.  Please enter a user account which has been associated with a blog.");
            }
            // Sorting happens after the limit. The limit therefore follows the order of
            // GetEditableModules, and only the returned items are ordered by title.
            items.Sort(new ItemComparer());
            return items.ToArray();
        }

        /// <summary>
        /// For a style item, itemId is a module id. Otherwise it is an entry id, and its module is
        /// found with GetModuleIdFromItemId.
        /// </summary>
        public Item GetItem(string itemId, UserInfo userInfo, PortalSettings portalSettings,ItemType itemType)
        {
            Item item = new Item();

            // A non-numeric id throws FormatException. A null id converts to 0.
            int thisItemID = Convert.ToInt32(itemId);
            ProviderStructs.HtmlInfoStruct thisItem;
            if (itemType == ItemType.Style)
            {
                thisItem = GetHtmlText(thisItemID);
            }
            else
            {
                int ModuleID = GetModuleIdFromItemId(itemId);
                // GetModuleIdFromItemId returns -1 when the id is not numeric or has no row.
                if (ModuleID == -1)
                {
                    throw new MetaPostException("NoPostAvailable", "The item does not exist.");
                }
                thisItem = GetHtmlText(ModuleID);
                ExpandableTextHtmlController objController = new ExpandableTextHtmlController();
                ExpandableTextHtmlInfo info = objController.GetExpandableTextHtml(ModuleID, thisItemID);
                // ParentId is filled from the module title read by GetHtmlText. This must happen
                // before thisItem.Title is replaced with the entry's own title.
                item.ParentId = thisItem.Title;
                thisItem.Title = info.Title;
                thisItem.DesktopHtml = info.Body;
                // The entry's stored LastUpdated is not used. The creation date reported is the
                // current time.
                thisItem.CreatedDate = System.DateTime.Now;
                thisItem.Id = info.ItemId;
                item.PageOrder = info.SortOrder.ToString();
            }
            item.Title = thisItem.Title ?? "";
            // Stored HTML is decoded before it is sent, so "&lt;p&gt;" reaches the client as
            // "<p>".
            item.Content = HttpUtility.HtmlDecode(thisItem.DesktopHtml);
            item.DateCreated = thisItem.CreatedDate;
            item.ItemId = thisItem.Id;

            return item;
        }

        public string NewItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
        {
            // The item is passed by ref, so this call can change it before its Title and Content
            // are read below.
            List<string> ImageList = MetaPostServices.GetImageListFromItem(ref item);

            string returnKey = string.Empty;

            if (item.ItemType == ItemType.Style)
            {
                if (item.StyleDetectionPost)
                {
                    try
                    {
                        // The current header and title are kept as temporary values for this user
                        // before being overwritten. DeleteItem relies on them to restore the
                        // module.
                        ProviderStructs.HtmlInfoStruct thisItem = GetHtmlText(Convert.ToInt32(item.StyleId));
                        string originalHtml = thisItem.DesktopHtml;
                        string originalTitle = thisItem.Title;

                        // Set the temporary values.
                        MetaPostServices.SetTempStyleValue(userInfo.UserID, "styleId", item.StyleId);
                        MetaPostServices.SetTempStyleValue(userInfo.UserID, "content", originalHtml);
                        MetaPostServices.SetTempStyleValue(userInfo.UserID, "title", originalTitle);

                        string newHtml = item.Content;
                        string newTitle = item.Title;
                        UpdateHtmlText(Convert.ToInt32(item.StyleId), newTitle, newHtml);

                        ModuleController objController = new ModuleController();
                        // thisItem.Id is the same module id as StyleId, so the temporary install
                        // URL points at that module's tab.
                        ModuleInfo objModule = objController.GetModule(thisItem.Id, Null.NullInteger, false);
                        MetaPostServices.SetTempInstallUrl(ProviderKey, Globals.NavigateURL(objModule.TabID));

                        returnKey = item.StyleId;
                    }
                    catch { throw; }
                }
                else
                {
                    throw new MetaPostException("FeatureNotImplemented","This feature is currently not implemented.");
                }
            }
            else
            {
                ExpandableTextHtmlController objController = new ExpandableTextHtmlController();
                ExpandableTextHtmlInfo info = new ExpandableTextHtmlInfo();
                // An entry needs its module id in ParentId. Null, empty or "0" is rejected here,
                // and any other non-numeric text throws FormatException in the next conversion.
                if (string.IsNullOrEmpty(item.ParentId) || item.ParentId == "0")
                {
                    throw new MetaPostException("PageParentRequired", "A page parent is required.  In Windows Live Writer, the Page Parent dropdown appears in the bottom left part of the screen.");
                }
                int ModuleID = Convert.ToInt32(item.ParentId);
                info.Title = item.Title;
                info.Body = item.Content;
                info.LastUpdated = System.DateTime.Now;
                info.ModuleId = ModuleID;
                info.ItemId = Null.NullInteger;
                info.IsExpanded = true;
                // A null PageOrder converts to sort order 0.
                info.SortOrder = Convert.ToInt32(item.PageOrder);

                objController.AddExpandableTextHtml(info);

                // AddExpandableTextHtml gives back no id, so the new entry is found again by
                // title. Among entries with that title the largest ItemId is taken, so ids 4 and 9
                // yield "9".
                List<ExpandableTextHtmlInfo> blogInfos = objController.GetExpandableTextHtmls(ModuleID, string.Empty);
                foreach (ExpandableTextHtmlInfo blogInfo in blogInfos)
                {
                    // The newest item of the title is the one just added.
                    if (blogInfo.Title == item.Title && (returnKey == string.Empty || blogInfo.ItemId > Convert.ToInt32(returnKey)))
                    {
                        returnKey = blogInfo.ItemId.ToString();
                    }
                }

                ModuleController moduleController = new ModuleController();
                ModuleInfo objModule = moduleController.GetModule(ModuleID, Null.NullInteger, false);
                MetaPostServices.SetTempInstallUrl(ProviderKey, Globals.NavigateURL(objModule.TabID));

                
            }
            // Images are saved under the returned id. If returnKey is still empty, Convert.ToInt32
            // throws FormatException.
            MetaPostServices.SaveItemImages(Convert.ToInt32(returnKey), ImageList, ProviderKey, portalSettings, userInfo.UserID);

            return returnKey;
        }

        /// <summary>
        /// For a style item, ItemId is the module id. For an entry, a numeric ParentId picks the
        /// module; null or non-numeric text falls back to a lookup by entry id.
        /// </summary>
        public bool EditItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
        {
            List<string> ImageList = MetaPostServices.GetImageListFromItem(ref item);
            if (item.ItemType == ItemType.Style)
            {
                int ModuleID = Convert.ToInt32(item.ItemId);
                UpdateHtmlText(ModuleID, item.Title, item.Content);
                SetRedirect(ModuleID);
            }
            else
            {
                ExpandableTextHtmlController objController = new ExpandableTextHtmlController();
                ExpandableTextHtmlInfo info = new ExpandableTextHtmlInfo();
                int ModuleID = 0;
                if (item.ParentId != null && int.TryParse(item.ParentId, out ModuleID))
                {
                    // A ParentId of "0" parses successfully but is rejected as a missing parent.
                    if (ModuleID == 0)
                    {
                        throw new MetaPostException("PageParentRequired", "A page parent is required.  In Windows Live Writer, the Page Parent dropdown appears in the bottom left part of the screen.");
                    }
                }
                else
                {
                    ModuleID = GetModuleIdFromItemId(item.ItemId.ToString());
                }
                info.Title = item.Title;
                info.Body = item.Content;
                info.LastUpdated = DateTime.Now;
                info.ModuleId = ModuleID;
                info.ItemId = Convert.ToInt32(item.ItemId);
                // Edited entries are saved collapsed, while NewItem saves them expanded.
                info.IsExpanded = false;
                info.SortOrder = Convert.ToInt32(item.PageOrder);

                objController.UpdateExpandableTextHtml(info);
                SetRedirect(ModuleID);
            }

            MetaPostServices.SaveItemImages(Convert.ToInt32(item.ItemId), ImageList, ProviderKey, portalSettings, userInfo.UserID);

            // Always true. Any failure surfaces only as an exception from the calls above.
            return true;
        }

        /// <summary>
        /// A style delete restores the header and title saved by NewItem's style detection post.
        /// Any other delete removes one entry from its module.
        /// </summary>
        public bool DeleteItem(string itemId, UserInfo userInfo, PortalSettings portalSettings,ItemType itemType)
        {
            if (itemType == ItemType.Style)
            {
                string styleId = string.Empty;
                string content = string.Empty;
                string title = string.Empty;

                // Get the values that are in the temp directory and set them back in the database.
                try
                {
                    // Failures while reading the temporary values are ignored. An empty styleId
                    // then skips the restore, and true is still returned.
                    styleId = MetaPostServices.GetTempStyleValue(userInfo.UserID, "styleId");
                    content = MetaPostServices.GetTempStyleValue(userInfo.UserID, "content");
                    title = MetaPostServices.GetTempStyleValue(userInfo.UserID, "title");
                    // A missing saved header is written back as an empty string.
                    if (string.IsNullOrEmpty(content)) { content = ""; }
                }
                catch { }

                if (!string.IsNullOrEmpty(styleId))
                {
                    try
                    {
                        ProviderStructs.HtmlInfoStruct thisItem = GetHtmlText(Convert.ToInt32(styleId));
                        UpdateHtmlText(Convert.ToInt32(styleId), title, content);
                    }
                    catch { return false; }
                }
            }
            else
            {
                ExpandableTextHtmlController objController = new ExpandableTextHtmlController();

                int ModuleID = GetModuleIdFromItemId(itemId);
                int ItemId = Convert.ToInt32(itemId);

                // The module id comes from the database, not from the client. It is -1 if the
                // entry id has no row.
                objController.DeleteExpandableTextHtml(ModuleID, ItemId);
            }
            return true;
        }

        /// <summary>
        /// Categories are not supported: both getters return null, SetItemCategories reports
        /// success, and NewCategory throws.
        /// </summary>
        public ItemCategoryInfo[] GetCategories(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings)
        {
            return null;
        }

        public bool SetItemCategories(string itemId, ItemCategory[] itemCategories, UserInfo userInfo, PortalSettings portalSettings)
        {
            return true; 
        }

        public ItemCategory[] GetItemCategories(string itemId, UserInfo userInfo, PortalSettings portalSettings)
        {
            return null;
        }

        public int NewCategory(string moduleLevelId, NewItemCategory category, UserInfo userInfo, PortalSettings portalSettings)
        {
            throw new MetaPostException("FeatureNotImplemented","This feature is currently not implemented.");
        }

        #endregion

        #region Private Methods

            /// <summary>
            /// Get specific HTML / Text module for editing by its module Id
            /// </summary>
            /// <param name="moduleId"></param>
        private ProviderStructs.HtmlInfoStruct GetHtmlText(int moduleId)
        {
            // Id is the module id, so callers can pass it back to UpdateHtmlText or GetModule.
            ProviderStructs.HtmlInfoStruct hInfo = new ProviderStructs.HtmlInfoStruct();

            ModuleController objController = new ModuleController();
            ModuleInfo htmlInfo = objController.GetModule(moduleId, Null.NullInteger);
            Hashtable htmltableInfo = objController.GetModuleSettings(moduleId);

            hInfo.Id = moduleId;
            hInfo.Title = htmlInfo.ModuleTitle;
            // The "as" cast leaves DesktopHtml null when the setting is missing or is not a
            // string.
            hInfo.DesktopHtml = htmltableInfo["ICG_ETH_Header"] as string;
            // The module's creation date is not read. The current time is used instead.
            hInfo.CreatedDate = System.DateTime.Now;

            return hInfo;
        }

        /// <summary>
        /// Returns -1 for a non-numeric id or when no row matches. If several rows match, the last
        /// one read wins.
        /// </summary>
        private int GetModuleIdFromItemId(string id)
        {
            int moduleId = -1;

            int itemId;
            if (!int.TryParse(id, out itemId))
                return moduleId;

            // Only the parsed integer is placed into the SQL text, never the caller's string.
            string sql = "SELECT ModuleId FROM {databaseOwner}{objectQualifier}ICG_ETH_ExpandableTextHtmlc WHERE ItemId = " + itemId.ToString();

            using (IDataReader dr = DataProvider.Instance().ExecuteSQL(sql))
            {
                while (dr.Read())
                {
                    moduleId = (int)dr["ModuleId"];
                }
            }
            return moduleId;
        }

        /// <summary>
        /// Registers the tab URL of the given module as the temporary install URL under this
        /// provider's key.
        /// </summary>
        private void SetRedirect(int moduleId)
        {
            ModuleController objController = new ModuleController();
            ModuleInfo objModule = objController.GetModule(moduleId, Null.NullInteger, false);
            MetaPostServices.SetTempInstallUrl(ProviderKey, Globals.NavigateURL(objModule.TabID));
        }

        private void UpdateHtmlText(int moduleId, string title, string desktopHtml)
        {
            ModuleController objController = new ModuleController();
            ModuleInfo htmlInfo = objController.GetModule(moduleId, Null.NullInteger);
            // The header setting is written before the title is changed. A failure in UpdateModule
            // therefore leaves the new header with the old title.
            objController.UpdateModuleSetting(moduleId, "ICG_ETH_Header", desktopHtml);
            htmlInfo.ModuleTitle = title;
            objController.UpdateModule(htmlInfo);
        }

        #endregion

        #region Comparer

        private class ItemComparer : IComparer<Item>
        {
            public int Compare(Item x, Item y)
            {
                // Ascending by title using culture-sensitive string.CompareTo. A null title on the
                // left-hand item throws NullReferenceException.
                return x.Title.CompareTo(y.Title);
            }
        }

        #endregion
    }
}
