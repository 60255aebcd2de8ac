using System;

using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;

namespace DordeTra
{
    /// <summary>
    /// The plug-in contract: the publishing web service loads a provider and calls these members
    /// for a desktop blogging client.
    /// </summary>
    public interface IPublishable
    {
        string ProviderKey { get; }
        string ManifestFilePath { get; }
        string LocalizationFilePath { get; }
        string ImageUploadPath { get; }
        string AttachmentUploadPath { get; }

        ModuleInfoStruct[] GetModulesForUser(UserInfo userInfo, PortalSettings portalSettings, string providerKey);
        Item[] GetRecentItems(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, int numberOfItems, RecentItemsRequestType requestType, string providerKey);
        Item GetItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType);
        string NewItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item);
        bool EditItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item);
        bool DeleteItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType);
        ItemCategoryInfo[] GetCategories(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings);
        bool SetItemCategories(string itemId, ItemCategory[] itemCategories, UserInfo userInfo, PortalSettings portalSettings);
        ItemCategory[] GetItemCategories(string itemId, UserInfo userInfo, PortalSettings portalSettings);
        int NewCategory(string moduleLevelId, NewItemCategory newCategory, UserInfo userInfo, PortalSettings portalSettings);
    }
}
