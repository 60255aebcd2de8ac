/*
 * Implements IPublishable for the DotNetNuke Announcements module. Every public item call first
 * authorizes the user against the modules MetaPostServices lists for this provider. Adds and
 * listings turn a tab-module id into a module id, while get, edit and delete look the module up
 * from the item id through a stored procedure. A controller matched to the installed module
 * version is then built through ControllerFactory, and records are converted to and from Item by
 * AnnouncementsInfoAdapter. Adds and edits take images out of the item before saving, refresh the
 * module cache, and then save the images under the item's id.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Web;

using DotNetNuke;
using MetaPostProvider.Announcements;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Modules.Announcements;
using DotNetNuke.Services.Localization;

namespace DordeTra
{

    /// <summary>
    /// Provides an interface to the DotNetNuke Open Source Announcements provider.
    /// </summary>
    public class metaPostAnnouncementsProvider : IPublishable
    {
        
        /// <summary>
        /// Derived from ModuleDefFriendlyString through MetaPostServices; the upload paths and
        /// every authorization call depend on this key.
        /// </summary>
        public string ProviderKey
        {
            get { return MetaPostServices.GetFriendlyNameFromModuleDefinition(this.ModuleDefFriendlyString); }
        }

        public string ModuleDefFriendlyString
        {
            get { return "Announcements"; }
        }

        public string ManifestFilePath
        {
            get { return "/DesktopModules/itcMetaPost/manifests/wlwAnnouncements.xml"; }
        }

        public string LocalizationFilePath
        {
            get { return "/DesktopModules/itcMetaPost/App_LocalResources/itcMetaPostAnnouncements"; }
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
            get { return null; }
        }

        /// <summary>
        /// Shared by the instance and replaced by each method that builds a controller, so it only
        /// holds the most recent one; DeleteItem declares a local of the same name instead.
        /// </summary>
        private MetaPostProvider.Announcements.ControllerFactory.AnnouncementsController_Proxy announcementController; 

        /// <summary>
        /// Resource keys passed as the first argument of each MetaPostException thrown here.
        /// </summary>
        private const string STR_RecentPostsError = "RecentPostsError";
        private const string STR_FeatureNotImplemented = "FeatureNotImplemented";
        private const string STR_AnnouncementDoesNotExist = "AnnouncementDoesNotExist";

        public ModuleInfoStruct[] GetModulesForUser(UserInfo userInfo, PortalSettings portalSettings, string providerKey)
        {
            return MetaPostServices.GetModulesForUser(providerKey, userInfo.UserID, portalSettings.PortalId);
        }

        /// <summary>
        /// moduleLevelId is a tab-module id that is turned into the Announcements module id before
        /// the controller is built.
        /// </summary>
        public Item[] GetRecentItems(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, int numberOfItems, RecentItemsRequestType requestType, string providerKey)
        {
            // Authorization runs before any data is read, checking add permission against the
            // tab-module id.
            MetaPostServices.AuthorizeUser(AuthorizationType.PermissionToAdd, moduleLevelId, GetModulesForUser(userInfo, portalSettings, this.ProviderKey));
            // Convert.ToInt32 throws a FormatException if moduleLevelId is not numeric.
            int announcementsModuleId = MetaPostServices.GetModuleIdByTabModuleId(Convert.ToInt32(moduleLevelId));

            List<Item> recentItems = new List<Item>();
            announcementController = MetaPostProvider.Announcements.ControllerFactory.CreateController(portalSettings.PortalId, announcementsModuleId);
             
            // DotNetNuke's null date is passed for both date arguments.
            ArrayList announcementItems = announcementController.GetAnnouncements(announcementsModuleId, Null.NullDate, Null.NullDate);
            // An empty result raises an error rather than returning an empty array.
            if (announcementItems.Count > 0)
            {
                int postCount = 0;
                // Items are taken in the order the controller returns them, and the count is
                // checked only after each add. With 10 announcements and numberOfItems 3, three
                // items come back; with numberOfItems 0, one item still comes back.
                foreach (AnnouncementInfo announcement in announcementItems)
                {
                    Item item = AnnouncementsInfoAdapter.ExtractAnnouncementInfo(announcement, portalSettings.PortalId);
                    recentItems.Add(item);
                    postCount++;
                    if (postCount >= numberOfItems) break;
                }
            }
            else
            {
                throw new MetaPostException(STR_RecentPostsError, "There are no Announcements associated with this user account.  Please enter a user account which has been associated with an Announcements module.");
            }

            return recentItems.ToArray();
        }

        /// <summary>
        /// The module id comes from the item id, so edit permission is checked against the module
        /// id, not a tab-module id.
        /// </summary>
        public Item GetItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
        {
            int announcementsModuleId = this.GetModuleIdFromItemId(itemId, portalSettings.PortalId);

            MetaPostServices.AuthorizeUser(AuthorizationType.PermissionToEdit, announcementsModuleId.ToString(), GetModulesForUser(userInfo, portalSettings, this.ProviderKey));
            
            announcementController = MetaPostProvider.Announcements.ControllerFactory.CreateController(portalSettings.PortalId, announcementsModuleId);

            AnnouncementInfo announcement = announcementController.GetAnnouncement(Convert.ToInt32(itemId), announcementsModuleId);
            Item item = AnnouncementsInfoAdapter.ExtractAnnouncementInfo(announcement, portalSettings.PortalId);

            return item;
        }

        /// <summary>
        /// The order matters: images are stripped from the item before the add, and they are saved
        /// only afterwards because that step needs the new announcement id.
        /// </summary>
        public string NewItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
        {
 
            MetaPostServices.AuthorizeUser(AuthorizationType.PermissionToAdd, moduleLevelId, GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

            List<string> imageList = MetaPostServices.GetImageListFromItem(ref item);
            // Convert.ToInt32 throws a FormatException if moduleLevelId is not numeric.
            int announcementsModuleId = MetaPostServices.GetModuleIdByTabModuleId(Convert.ToInt32(moduleLevelId));
            item.ItemId = "-1";
            int newItemId = AddAnnouncement(item, announcementsModuleId, userInfo);
            ModuleController objModules = new ModuleController();
            // The module is fetched with DotNetNuke's null tab id so its cache can be refreshed
            // and the new announcement can show.
            ModuleInfo myModule = objModules.GetModule(announcementsModuleId, Null.NullInteger, false);
            MetaPostServices.RefreshCache(myModule, objModules);

            MetaPostServices.SaveItemImages(newItemId, imageList, this.ProviderKey, portalSettings, userInfo.UserID);

            return newItemId.ToString();
        }

        /// <summary>
        /// moduleLevelId is not read; the module is found from item.ItemId instead, after the
        /// images have been taken out of the item.
        /// </summary>
        public bool EditItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
        {
            List<string> imageList = MetaPostServices.GetImageListFromItem(ref item);
            int announcementsModuleId = this.GetModuleIdFromItemId((string)item.ItemId, portalSettings.PortalId);

            MetaPostServices.AuthorizeUser(AuthorizationType.PermissionToEdit, announcementsModuleId.ToString(), this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

            // Throws MetaPostException if no announcement with this id exists, so the cache
            // refresh and image save are skipped.
            this.UpdateAnnouncement(item, announcementsModuleId, userInfo);

            ModuleController objModules = new ModuleController();
            ModuleInfo myModule = objModules.GetModule(announcementsModuleId, Null.NullInteger, false);
            MetaPostServices.RefreshCache(myModule, objModules);

            MetaPostServices.SaveItemImages(Convert.ToInt32(item.ItemId), imageList, this.ProviderKey, portalSettings, userInfo.UserID);

            // Returns true whenever no exception was thrown.
            return true;
        }

        /// <summary>
        /// The module is resolved before authorization, so an unknown item id fails in the lookup
        /// before any permission check.
        /// </summary>
        public bool DeleteItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
        {
            int announcementsModuleId = GetModuleIdFromItemId(itemId, portalSettings.PortalId);

            MetaPostServices.AuthorizeUser(AuthorizationType.PermissionToEdit, announcementsModuleId.ToString(), this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

            MetaPostProvider.Announcements.ControllerFactory.AnnouncementsController_Proxy announcementController = MetaPostProvider.Announcements.ControllerFactory.CreateController(portalSettings.PortalId, announcementsModuleId);
            // The proxy decides whether the module id is passed along with the item id.
            announcementController.Delete(Convert.ToInt32(itemId));

            return true;
        }

        public ItemCategoryInfo[] GetCategories(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings)
        {
            // Returns null rather than an empty array.
            return null;
        }

        /// <summary>
        /// *Not implemented*
        /// </summary>
        /// <param name="itemId"></param>
        /// <param name="itemCategories"></param>
        /// <param name="userinfo"></param>
        /// <param name="portalSettings"></param>
        /// <returns></returns>
        public bool SetItemCategories(string itemId, ItemCategory[] itemCategories, UserInfo userInfo, PortalSettings portalSettings)
        {
            return true;
        }

        /// <summary>
        /// *Not implemented*
        /// </summary>
        /// <param name="itemId"></param>
        /// <param name="userInfo"></param>
        /// <param name="portalSettings"></param>
        /// <returns></returns>
        public ItemCategory[] GetItemCategories(string itemId, UserInfo userInfo, PortalSettings portalSettings)
        {
            return null;
        }

        /// <summary>
        /// *Not implemented*
        /// </summary>
        /// <param name="moduleLevelId"></param>
        /// <param name="newCategory"></param>
        /// <param name="userInfo"></param>
        /// <param name="portalSettings"></param>
        /// <returns></returns>
        public int NewCategory(string moduleLevelId, NewItemCategory newCategory, UserInfo userInfo, PortalSettings portalSettings)
        {
            throw new MetaPostException(STR_FeatureNotImplemented, "This feature is currently not implemented.");
        }

        /// <summary>
        /// Pass in a unique link id (not a moduleid) of an announcements article to find out which announcements module it belongs to.
        /// </summary>
        /// <param name="itemId"></param>
        /// <returns></returns>
        private int GetModuleIdFromItemId(string itemId, int portalId)
        {
            // The stored procedure maps an announcement item id to the module that owns it.
            const string StoredProcedureToGetModuleId = "itcmetapost_Announcements_get_moduleid_by_itemid";
            object[] parameters = { itemId };
            // ExecuteScalar returns an object that is unboxed to int. A null result, meaning no
            // row, throws a NullReferenceException, and any other numeric type throws an
            // InvalidCastException.
            int announcementModuleId = (int)DotNetNuke.Data.DataProvider.Instance().ExecuteScalar(StoredProcedureToGetModuleId, parameters);
            return announcementModuleId;
        }

        private int AddAnnouncement(Item item, int moduleId, UserInfo userInfo)
        {
            // The controller is built from the user's portal id rather than from the portal
            // settings.
            announcementController = MetaPostProvider.Announcements.ControllerFactory.CreateController(userInfo.PortalID, moduleId);

            const int cannotModifyIfNegative = -1;

            AnnouncementInfo announcementInfo = new AnnouncementInfo();

            // Set to -1 so that FillAnnouncementInfo's Convert.ToInt32 gives -1, marking a record
            // that does not exist yet.
            item.ItemId = cannotModifyIfNegative;
            AnnouncementsInfoAdapter.FillAnnouncementInfo(ref announcementInfo, item, moduleId, userInfo);

            // The new id comes from the version-specific Add, which calls the data provider
            // through reflection.
            int newAnnouncementItemId = announcementController.Add(announcementInfo);

            return newAnnouncementItemId;
        }

        private void UpdateAnnouncement(Item item, int moduleId, UserInfo userInfo)
        {
            announcementController = MetaPostProvider.Announcements.ControllerFactory.CreateController(userInfo.PortalID, moduleId);
            
            // The stored record is loaded first so that fields FillAnnouncementInfo does not set,
            // such as Url, ImageSource, ViewOrder and ExpireDate, keep their saved values.
            AnnouncementInfo announcementInfo = announcementController.GetAnnouncement(Convert.ToInt32(item.ItemId), moduleId);
            if (announcementInfo == null)
            {
                throw new MetaPostException(STR_AnnouncementDoesNotExist, "The announcement cannot be updated because it does not exist.");
            }

            AnnouncementsInfoAdapter.FillAnnouncementInfo(ref announcementInfo, item, moduleId, userInfo);
            announcementController.UpdateAnnouncement(announcementInfo);
        }
    }
}
