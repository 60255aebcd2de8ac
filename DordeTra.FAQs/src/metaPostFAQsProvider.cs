using System;
using System.Collections.Generic;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Collections;
using DotNetNuke.Common;
using DotNetNuke.Data;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Definitions;
using DotNetNuke.Security;
using DotNetNuke.Security.Permissions;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Common.Utilities;
using FAQs = DotNetNuke.Modules.FAQs;
using Users = DotNetNuke.Entities.Users;

namespace DordeTra
{
    public class metaPostFAQsProvider : IPublishable
    {
        #region Properties
        /// <summary>
        /// The key used to identify the metaPost provider.
        /// </summary>
        public string ProviderKey
        {
            get { return MetaPostServices.GetFriendlyNameFromModuleDefinition("FAQs"); }
        }

       /// <summary>
        /// The path of the manifest files.  This file tells the 
        /// editor where to find categories, tags, the posting URL, etc.
        /// Also, whether or not the module is multi-instance.
        /// </summary>
        public string ManifestFilePath
        {
            get { return "/DesktopModules/itcMetaPost/manifests/wlwfaqs.xml"; }
        }

        /// <summary>
        /// The path of the localization files.  Localization files
        /// hold all of the text messages that the provider uses.
        /// </summary>
        public string LocalizationFilePath
        {
            get { return "/DesktopModules/itcMetaPost/App_LocalResources/itcMetaPostFAQs"; }
        }

        /// <summary>
        /// The path where all images from posts are stored.  Images are saved
        /// as X_k.jpg, where X is the ItemId of the post, and k is an integer >= 0,
        /// indicating the locale.  For instance, there could be posts 2929_0.jpg,
        /// 2929_1.jpg, and 2929_2.jpg, each corresponding to a different locale.
        /// </summary>
        public string ImageUploadPath
        {
            get { return MetaPostServices.GetProviderImageUploadPath(ProviderKey); }
        }

        /// <summary>
        /// The path where all attachments from posts are stored.  Attachments are saved
        /// as X_k.nnn, where X is the ItemId of the post, and k is an integer >= 0,
        /// indicating the locale.  For instance, there could be posts 2929_0.pdf,
        /// 2929_1.pdf, and 2929_2.pdf, each corresponding to a different locale.
        /// </summary>
        public string AttachmentUploadPath
        {
            get { return MetaPostServices.GetProviderAttachmentUploadPath(ProviderKey); }
        }

        /// <summary>
        /// Not implemented.
        /// </summary>
        public string SettingsUserControlPath
        {
            get { throw new NotImplementedException(); }
        }


        #endregion

        #region Members

        /// <summary>
        /// Returns an array of <ModuleInfoStruct>, consisting of information
        /// about modules of a certain type (by providerKey) related to the
        /// user account credentials (turned into <UserInfo> by the webservice).
        /// </summary>
        /// <param name="userInfo">The user attempting to edit this content (connected to MetaPost)</param>
        /// <param name="portalSettings">The current portal the user is logged into</param>
        /// <param name="providerKey">The key of this provider--used in this sense to filter the content
        /// 									appropriately.</param>
        public ModuleInfoStruct[] GetModulesForUser(UserInfo userInfo, PortalSettings portalSettings, string providerKey)
        {
            return MetaPostServices.GetModulesForUser(providerKey, userInfo.UserID, portalSettings.PortalId);
        }

        /// <summary>
        /// Returns an array of <Item>s, all of which are recent content for
        /// a particular module, based on the passed-in 'moduleLevelId' (= TabModuleId)
        /// and the portal-level PortalId.
        /// </summary>
        /// <param name="moduleLevelId">The TabModuleId, not ModuleId.</param>
        /// <param name="numberOfItems">The number of items to retrieve.</param>
        public Item[] GetRecentItems(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, int numberOfItems, RecentItemsRequestType requestType, string providerKey)
        {
            //check authorization...
            MetaPostServices.AuthorizeUser(AuthorizationType.ModuleLevelId, moduleLevelId, this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

            //Some research may be necessary, but I think TabModuleId is appropriate
            //for all modules.
            int moduleId = MetaPostServices.GetModuleIdByTabModuleId(Convert.ToInt32(moduleLevelId));
            List<Item> items = new List<Item>();

            //Get the recent FAQs...
            FAQs.FAQsController faqController = new FAQs.FAQsController();
            ArrayList faqArray = faqController.ListFAQ(moduleId, 0);

            // An empty module is reported as an error rather than returned as an empty array.
            if (faqArray.Count > 0)
            {
                int count = 0;
                foreach (FAQs.FAQsInfo faq in faqArray)
                {
                    Item item = new Item();
                    item.ItemId = faq.ItemId.ToString();
                    // The recent list strips tags from titles, while GetItem keeps HTML in the
                    // question and splits it into the body instead.
                    item.Title = HtmlUtils.StripTags(HttpUtility.HtmlDecode(faq.Question), false);
                    item.Content = HttpUtility.HtmlDecode(faq.Answer);
                    item.DateCreated = faq.CreatedDate;

                    items.Add(item);
                    count++;

                    //Only return the number passed in...
                    if (count >= numberOfItems)
                        break;
                }
            }
            else
                throw new MetaPostException("RecentPostsError", "There are no FAQs associated with this user account.  Please enter a user account which has been associated with a blog.");

            return items.ToArray();
        }

        /// <summary>
        /// Returns an item, based on the passed-in ItemID and the
        /// PortalSettings.
        /// </summary>
        /// <remarks>
        /// The ItemType has no meaning to this provider.
        /// </remarks>
        /// <param name="itemId">An integer encoded as a string, representing the ItemId to load.</param>
        /// <param name="portalSettings">The portalSettings of the caller.</param>
        /// <param name="itemType">The ItemType of the caller.</param>
        public Item GetItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
        {
            Item item = new Item();

            //Get the moduleId from the itemId.  We do this because
            //we have to talk to the FAQsController...
            // A FAQ is addressed by its ItemId alone, so the owning module is looked up first.
            // Authorization and the FAQ controller both need that ModuleId.
            int moduleId = Convert.ToInt32(this.GetModuleIdFromItemId(itemId, portalSettings.PortalId));

            //check authorization...
            MetaPostServices.AuthorizeUser(AuthorizationType.ModuleId, moduleId.ToString(), this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

            //Get the FAQ
            FAQs.FAQsController faqController = new FAQs.FAQsController();
            FAQs.FAQsInfo faq = faqController.GetFAQ(Convert.ToInt32(itemId), moduleId);

            bool containsHtml = MetaPostServices.ContainsHtml(HttpUtility.HtmlDecode(faq.Question));

            if (containsHtml)
            {
                item.Title = MetaPostServices.GetString("TitleContainsHtml", "Titles which contain HTML are managed as a split post.", this.LocalizationFilePath, portalSettings.DefaultLanguage);
                // A question that holds HTML cannot be shown as a plain title, so it goes into the
                // body ahead of the "<!--more-->" marker, with the answer after it. When the
                // editor sends this back, UpdateFaq reads the part before the marker as the
                // question and the part after it as the answer.
                item.Content = HttpUtility.HtmlDecode(faq.Question) + "<!--more-->" + HttpUtility.HtmlDecode(faq.Answer);
            }
            else
            {
                item.Title = HttpUtility.HtmlDecode(faq.Question);
                item.Content = HttpUtility.HtmlDecode(faq.Answer);
            }
            item.DateCreated = faq.CreatedDate;
            item.ItemId = faq.ItemId;

            //get the user's name...
            Users.UserController userController = new Users.UserController();
            UserInfo author = userController.GetUser(portalSettings.PortalId, Convert.ToInt32(faq.CreatedByUser));
            // If the creator is no longer found in this portal, the author is left empty instead
            // of failing the whole request.
            item.AuthorId = (author == null) ? string.Empty : author.DisplayName;

            return item;
        }

        /// <summary>
        /// Returns a new post (blog/article/message), matching
        /// the parameters in the passed-in Item.  Consider 'moduleLevelId'
        /// to be roughly equal to 'tabModuleId'.
        /// </summary>
        public string NewItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
        {
            //check authorization...
            MetaPostServices.AuthorizeUser(AuthorizationType.ModuleLevelId, moduleLevelId, this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

            // The image list is taken from the item before it is saved. The item is passed by ref,
            // so the content that UpdateFaq stores is whatever remains after this call.
            List<String> imageList = MetaPostServices.GetImageListFromItem(ref item);

            //Some research may be necessary, but I think TabModuleId is appropriate
            //for all modules.
            int moduleId = MetaPostServices.GetModuleIdByTabModuleId(Convert.ToInt32(moduleLevelId));

            item.ItemId = "-1";
            // The FAQ is saved before its images, because the image file names are built from the
            // ItemId, which a new FAQ only gets from AddFAQ.
            int itemId = UpdateFaq(item, moduleId, userInfo);
            MetaPostServices.SaveItemImages(itemId, imageList, this.ProviderKey, portalSettings, userInfo.UserID);
            return itemId.ToString();
        }

        /// <summary>
        /// Modifies an item, returning the result.
        /// </summary>
        /// <remarks>
        /// The ItemType has no meaning to this provider, for now.
        /// </remarks>
        public bool EditItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
        {
            List<String> imageList = MetaPostServices.GetImageListFromItem(ref item);

            //Get the moduleId from the itemId.  We do this because
            //we have to talk to the FAQsController...
            string moduleId = this.GetModuleIdFromItemId((string)item.ItemId, portalSettings.PortalId);

            //check authorization...
            MetaPostServices.AuthorizeUser(AuthorizationType.ModuleId, moduleId, this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));
            
            this.UpdateFaq(item, Convert.ToInt32(moduleId), userInfo);
            // The id sent by the editor is kept as is, so images are saved under the same ItemId
            // that was updated.
            MetaPostServices.SaveItemImages(Convert.ToInt32(item.ItemId), imageList, this.ProviderKey, portalSettings, userInfo.UserID);
            return true;
        }

        /// <summary>
        /// Deletes an item.
        /// </summary>
        /// <remarks>
        /// The ItemType has no meaning to this provider, for now.
        /// </remarks>
        public bool DeleteItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
        {
            //Get the moduleId from the itemId...
            string moduleId = this.GetModuleIdFromItemId(itemId, portalSettings.PortalId);

            //check authorization...
            MetaPostServices.AuthorizeUser(AuthorizationType.ModuleId, moduleId, this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

            //Delete the FAQ...
            FAQs.FAQsController faqController = new FAQs.FAQsController();
            // The ModuleId comes from the FAQ itself, so the delete is checked against the module
            // that really owns the item.
            faqController.DeleteFAQ(Convert.ToInt32(itemId), Convert.ToInt32(moduleId));
            return true;
        }

        /// <summary>
        /// Gets the category list for the current portal and
        /// moduleLevelId (= TabModuleId).
        /// </summary>
        public ItemCategoryInfo[] GetCategories(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings)
        {
            int moduleId = MetaPostServices.GetModuleIdByTabModuleId(Convert.ToInt32(moduleLevelId));
            List<ItemCategoryInfo> itemCategories = new List<ItemCategoryInfo>();
            FAQs.FAQsController faqController = new FAQs.FAQsController();

            ArrayList arrFaqCategories = faqController.ListCategories(moduleId);

            foreach (FAQs.CategoryInfo faqCategory in arrFaqCategories)
            {
                ItemCategoryInfo itemCategory = new ItemCategoryInfo();
                itemCategory.CategoryId = faqCategory.FaqCategoryId;
                itemCategory.CategoryName = faqCategory.FaqCategoryName;
                // FAQ categories have no description, so the name is repeated here. The list is
                // flat, so every ParentId is 0.
                itemCategory.Description = faqCategory.FaqCategoryName;
                itemCategory.HtmlUrl = "";
                itemCategory.RssUrl = "";
                itemCategory.ParentId = 0;
                itemCategories.Add(itemCategory);
            }
            return itemCategories.ToArray();          
        }

        /// <summary>
        /// Sets the categories of a given item (post/article/message).
        /// </summary>
        public bool SetItemCategories(string itemId, ItemCategory[] itemCategories, UserInfo userInfo, PortalSettings portalSettings)
        {
            // Categories are not applied here. UpdateFaq takes the category from item.Categories
            // when the FAQ is saved.
            return true;
        }

        /// <summary>
        /// Gets the categories for a given itemId, by checking the
        /// CategoryId field for that FAQ, and then looking up the name
        /// only if the ID is valid.
        /// </summary>
        public ItemCategory[] GetItemCategories(string itemId, UserInfo userInfo, PortalSettings portalSettings)
        {
            List<ItemCategory> itemCategories = new List<ItemCategory>();

            //Get the moduleId from the itemId...
            int moduleId = Convert.ToInt32(this.GetModuleIdFromItemId(itemId, portalSettings.PortalId));

            //Get the FAQ...
            FAQs.FAQsController faqController = new FAQs.FAQsController();
            FAQs.FAQsInfo faq = faqController.GetFAQ(Convert.ToInt32(itemId), moduleId);

            //Check the category Id...
            if (faq.CategoryId != -1)
            {
                ItemCategory itemCategory;
                FAQs.CategoryInfo cat = faqController.GetCategory(faq.CategoryId, moduleId);
                itemCategory = new ItemCategory();
                itemCategory.CategoryId = faq.CategoryId.ToString();
                itemCategory.CategoryName = cat.FaqCategoryName;
                itemCategories.Add(itemCategory);
            }

            return itemCategories.ToArray();
        }

        /// <summary>
        /// Unsupported for this provider.
        /// </summary>
        public int NewCategory(string moduleLevelId, NewItemCategory category, UserInfo userInfo, PortalSettings portalSettings)
        {
            throw new MetaPostException("FeatureNotImplemented", "This feature is currently not implemented.");
        }
        #endregion

        #region Internal Methods/Interfaces
        private string GetModuleIdFromItemId(string itemId, int portalId)
        {
            int value;
            object[] args = {itemId};
            // The stored procedure's result is cast straight to int, so an itemId that belongs to
            // no FAQ makes this line throw. Callers convert the returned string back to an int.
            value = (int)DataProvider.Instance().ExecuteScalar("itcmetapost_faqs_get_moduleid_by_itemid", args);
            return value.ToString();
        }

        private int UpdateFaq(Item item, int moduleId, UserInfo userInfo)
        {
            FAQs.FAQsController faqController = new FAQs.FAQsController();
            FAQs.CategoryInfo catInfo = null;

            int itemId;
            //Category Handling
            if (item.Categories.Length > 0)
            {
                string catName = item.Categories[0];
                ArrayList arrCat = faqController.ListCategories(moduleId);

                foreach (FAQs.CategoryInfo cat in arrCat)
                {
                    // If two categories share a name, the last one in the list wins, because the
                    // loop does not stop at the first match.
                    if (cat.FaqCategoryName == catName)
                        catInfo = cat;
                }
            }

            FAQs.FAQsInfo faq = new FAQs.FAQsInfo();
            // NewItem sets ItemId to "-1" to ask for a new FAQ. Any other value must parse as an
            // integer, or Convert throws.
            faq.ItemId = (item.ItemId.ToString() == "-1") ? -1 : Convert.ToInt32(item.ItemId);
            if (catInfo != null)
            {
                faq.CategoryId = catInfo.FaqCategoryId;
            }
            // A split post arrives with ExtendedContent set. The body before the marker then
            // becomes the question and ExtendedContent the answer, and the title is ignored.
            // Without a split, the title is the question and the body is the answer.
            faq.Question = string.IsNullOrEmpty(item.ExtendedContent) ? item.Title : item.Content;
            faq.Answer = string.IsNullOrEmpty(item.ExtendedContent) ? item.Content : item.ExtendedContent;
            faq.CreatedByUser = userInfo.UserID.ToString();
            faq.ViewCount = 0;
            faq.CreatedDate = DateTime.Now;
            faq.DateModified = DateTime.Now;
            faq.ModuleId = moduleId;
            // Encoding happens after the question and answer are chosen, so both parts of a split
            // post are encoded too. Every reader in this class HtmlDecodes these fields, so stored
            // text must stay encoded.
            faq.Question = HttpUtility.HtmlEncode(faq.Question);
            faq.Answer = HttpUtility.HtmlEncode(faq.Answer);

            // An ItemId of -1 adds a row and takes the new id from AddFAQ. Any other id updates
            // that FAQ in place and returns the same id.
            if (faq.ItemId == -1)
            {
                //New post...
                itemId = faqController.AddFAQ(faq);
            }
            else
            {
                //Edit post...
                faqController.UpdateFAQ(faq);
                itemId = faq.ItemId;
            }
            return itemId;
        }
        #endregion
    }
}
