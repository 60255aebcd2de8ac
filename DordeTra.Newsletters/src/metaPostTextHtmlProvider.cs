#region Using Directives

using System;
using System.Collections.Generic;
using DotNetNuke.Common;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using System.Web;
using System.Data.SqlClient;
using DotNetNuke.Data;
using System.Data;
using System.Text.RegularExpressions;

#endregion

namespace DordeTra
{
    public class metaPostTextHtmlProvider : IPublishable
    {
        #region "Public Members"

        public string ProviderKey
        {
            // The upload paths below are keyed by this value, so changing the name it looks up
            // also changes where images and attachments go.
            get { return MetaPostServices.GetFriendlyNameFromModuleDefinition("OnyakTech Axon Core"); }
        }

        public string ManifestFilePath
        {
            get { return "/DesktopModules/itcMetaPost/manifests/wlwaxon.xml"; }
        }

        public string LocalizationFilePath
        {
            get { return "/DesktopModules/itcMetaPost/App_LocalResources/itcMetaPostAxon"; }
        }

        // upload image settings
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

        public string FooterScriptIncludePath
        {
            get { return "/DesktopModules/itcMetaPost/js/mg.js"; }
        }

        /// <summary>
        /// This returns the module list for the user. This provider
        /// returns a single module
        /// </summary>
        /// <param name="userInfo">The <see cref="DotNetNuke.Entities.Users.UserInfo"/> object.</param>
        /// <param name="portalSettings">The <see cref="DotNetNuke.Entities.Portals.PortalSettings"/> object.</param>
        /// <param name="providerKey">The unique key for this provider</param>
        /// <returns>Modules available for the user.</returns>
        public ModuleInfoStruct[] GetModulesForUser(UserInfo userInfo, PortalSettings portalSettings, string providerKey)
        {
            // The array always has exactly one entry.
            ModuleInfoStruct[] modules = new ModuleInfoStruct[1];
            ModuleInfoStruct module = new ModuleInfoStruct();

            // for this provider, we return a single module entry for the user
            module.ModuleLevelId = portalSettings.PortalId.ToString(); // moduleLevelId not used
            // If the text contains "[PortalName]", it is replaced below, so a portal named "Main
            // Site" gives "Newsletters for Main Site".
            string accountName = MetaPostServices.GetString("DefaultAccountName", "Newsletters for [PortalName]", this.LocalizationFilePath, portalSettings.DefaultLanguage);
            accountName = accountName.Replace("[PortalName]", portalSettings.PortalName);
            module.ModuleName = accountName;
            module.Url = MetaPostServices.GetRedirectUrl(providerKey, portalSettings.HomeTabId);

            // add data back to collection
            modules[0] = module;

            // return collection
            return modules;
        }

        /// <summary>
        /// This method handles getting items of type html
        /// </summary>
        /// <param name="moduleLevelId">Since this provider returns a single module, moduleLevelId is not used.</param>
        /// <param name="userInfo">The user whose roles decide which items are returned.</param>
        /// <param name="portalSettings">The <see cref="DotNetNuke.Entities.Portals.PortalSettings"/> object.</param>
        /// <param name="numberOfItems">Not used.</param>
        /// <param name="requestType">The <see cref="DordeTra.RecentItemsRequestType"/>.</param>
        /// <param name="providerKey">The unique key for this provider</param>
        /// <returns></returns>
        public Item[] GetRecentItems(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, int numberOfItems, RecentItemsRequestType requestType, string providerKey)
        {
            List<Item> arItems = new List<Item>();
            Item item;

            string sql = "SELECT " +
                "Name, " +
                "Description, " +
                "CampaignSystemID, " +
                "CampaignSecuredRoles, " +
                "CreateDate " +
                "FROM {databaseOwner}{objectQualifier}OnyakAXCampaign (nolock) " +
                "WHERE RunType = 0 and PortalID = " + portalSettings.PortalId.ToString();

            IDataReader reader = DataProvider.Instance().ExecuteSQL(sql);

            try
            {
                // Column ordinals are looked up once, before the loop, rather than per row.
                int fCampaignSecuredRoles = reader.GetOrdinal("CampaignSecuredRoles");
                int fCampaignSystemID = reader.GetOrdinal("CampaignSystemID");
                int fDescription = reader.GetOrdinal("Description");
                int fName = reader.GetOrdinal("Name");
                int fCreateDate = reader.GetOrdinal("CreateDate");


                while (reader.Read())
                {
                    // Rows the user may not see are skipped silently. The result can therefore be
                    // empty even when campaigns exist.
                    if (IsUserPrivileged(userInfo, reader.GetString(fCampaignSecuredRoles)))
                    {
                        item = new Item();
                        item.ItemId = reader.GetInt32(fCampaignSystemID);
                        item.Title = reader.GetString(fName);
                        item.Content = reader.GetString(fDescription);
                        item.DateCreated = reader.GetDateTime(fCreateDate);
                        // Every item links to the portal home tab, not to a page for the campaign.
                        item.Link = Globals.NavigateURL(portalSettings.HomeTabId);
                        arItems.Add(item);
                    }
                }
            }

            finally
            {
                // The reader is disposed even if a column lookup or a read throws.
                if (reader != null)
                {
                    reader.Dispose();
                }
            }

            // Every matching campaign is returned. numberOfItems and requestType do not limit or
            // order the list.
            return arItems.ToArray();
        }

        /// <summary>
        /// This is a generic method to return an item even though we only need the ID.
        /// </summary>
        /// <param name="itemId">The ID (Primary Key) of the campaign database record.</param>
        /// <param name="userInfo">The user whose roles decide whether the item is returned.</param>
        /// <param name="portalSettings">The <see cref="DotNetNuke.Entities.Portals.PortalSettings"/> object.</param>
        /// <param name="itemType">This navigates to external - not supported.</param>
        /// <returns>
        /// The <see cref="DordeTra.Item"/> object.
        /// </returns>
        public Item GetItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
        {
            // When no row matches or the user is not privileged, an empty Item comes back rather
            // than null.
            Item item = new Item();
            // A non-numeric id throws FormatException. A null id converts to 0.
            int iCampaignId = Convert.ToInt32(itemId);

            string sql = "SELECT " +
                "Subject, " +
                "BodyContent, " +
                "CampaignSystemID, " +
                "CampaignSecuredRoles, " +
                "CreateDate " +
                "FROM {databaseOwner}{objectQualifier}OnyakAXCampaign (nolock) " +
                "WHERE RunType = 0 and CampaignSystemID = " + iCampaignId.ToString() + " and PortalID = " + portalSettings.PortalId.ToString();

            IDataReader reader = DataProvider.Instance().ExecuteSQL(sql);

            try
            {
                int fCampaignSecuredRoles = reader.GetOrdinal("CampaignSecuredRoles");
                int fCampaignSystemID = reader.GetOrdinal("CampaignSystemID");
                int fBodyContent = reader.GetOrdinal("BodyContent");
                int fSubject = reader.GetOrdinal("Subject");
                int fCreateDate = reader.GetOrdinal("CreateDate");

                while (reader.Read())
                {
                    if (IsUserPrivileged(userInfo, reader.GetString(fCampaignSecuredRoles)))
                    {
                        item.ItemId = reader.GetInt32(fCampaignSystemID);
                        item.Title = reader.GetString(fSubject);
                        item.Content = reader.GetString(fBodyContent);
                        item.DateCreated = reader.GetDateTime(fCreateDate);
                        item.Link = Globals.NavigateURL(portalSettings.HomeTabId);
                        // The first row that passes the role check wins.
                        break;
                    }
                }
            }

            finally
            {
                if (reader != null)
                {
                    reader.Dispose();
                }
            }

            return item;
        }

        /// <summary>
        /// This would add a new item to the database, but this provider
        /// does not allow a user to add new items from the meta post page.
        /// Only style detection posts are accepted.
        /// </summary>
        /// <param name="moduleLevelId">Not Used.</param>
        /// <param name="userInfo">An <see cref="DotNetNuke.Entities.Users.UserInfo"/> object.</param>
        /// <param name="portalSettings">Portal settings.</param>
        /// <param name="item">An <see cref="DordeTra.Item"/> object.</param>
        /// <returns>The new ID associated with the record.</returns>
        /// <exception cref="MetaPostException">Thrown for any item that is not a style detection post.</exception>
        public string NewItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
        {
            // The style detection post gets the fixed id "1". DeleteItem accepts that same id, so
            // the client can remove the post afterwards.
            if (item.StyleDetectionPost)
                return "1";
            else
                throw new MetaPostException("FeatureNotImplemented", "This feature is currently not implemented.");
        }

        /// <summary>
        /// This updates an existing item in the database. Since this provides does
        /// not store categories, we only need to look at the title and content.
        /// </summary>
        /// <param name="moduleLevelId">Not used.</param>
        /// <param name="userInfo">User requesting the edit.</param>
        /// <param name="portalSettings">Settings for the portal.</param>
        /// <param name="item">The item data from the meta post form.</param>
        /// <returns>A <see langword="Boolean"/> value specifying whether the operation was successful.</returns>
        public bool EditItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
        {
            // Get image list from post content and clean post content by removing the images
            List<string> entries = MetaPostServices.GetImageListFromItem(ref item);

            // Repair the [RSS:: tokens
            string FixedContent = RepairRSSTokens(item.Content);

            // Update details
            UpdateCampaign(Convert.ToInt32(item.ItemId), item.Title, FixedContent, userInfo, portalSettings);

            // Save images
            MetaPostServices.SaveItemImages(Convert.ToInt32(item.ItemId), entries, this.ProviderKey, portalSettings, userInfo.UserID);

            // Always true. Any failure surfaces only as an exception from the calls above.
            return true;
        }

        /// <summary>
        /// The delete method is not supported, except for the style detection item.
        /// </summary>
        /// <param name="itemId">Only the style detection item id "1" is accepted.</param>
        /// <param name="userInfo">Not Used.</param>
        /// <param name="portalSettings">Not Used.</param>
        /// <param name="itemType">This navigates to external - not supported.</param>
        /// <returns>Boolean result.</returns>
        public bool DeleteItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
        {
            // An exact string comparison, so " 1" or "01" are rejected.
            if (itemId == "1")
                return true;
            else
                throw new MetaPostException("FeatureNotImplemented", "This feature is currently not implemented.");
        }

        /// <summary>
        /// Method to return a collection of category items. This provider does 
        /// not implement categories.
        /// </summary>
        /// <param name="moduleLevelId">Since this provider returns a single module, moduleLevelId is not used.</param>
        /// <param name="userInfo">Not Used.</param>
        /// <param name="portalSettings">The <see cref="DotNetNuke.Entities.Portals.PortalSettings"/> object.</param>
        /// <returns>
        /// A collection of <see cref="DordeTra.ItemCategoryInfo"/> object.
        /// </returns>
        public ItemCategoryInfo[] GetCategories(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings)
        {
            // Null is returned, not an empty array.
            return null;
        }

        /// <summary>
        /// Method to set the categories for an item. This provider
        /// does not implement categories.
        /// </summary>
        /// <param name="itemId">The item id.</param>
        /// <param name="itemCategories">An array of item categories objects.</param>
        /// <param name="userInfo">The user info object.</param>
        /// <param name="portalSettings">The portal settings object.</param>
        /// <returns>True if the update occurs.</returns>
        public bool SetItemCategories(string itemId, ItemCategory[] itemCategories, UserInfo userInfo, PortalSettings portalSettings)
        {
            // Reports success even though nothing is stored.
            return true;
        }

        /// <summary>
        /// Method to retrieve the items categories. This
        /// provider does not implement categories.
        /// </summary>
        /// <param name="itemId">The item id.</param>
        /// <param name="userInfo">The user info object.</param>
        /// <param name="portalSettings">The portal settings object.</param>
        /// <returns>A collection of item category objects.</returns>
        public ItemCategory[] GetItemCategories(string itemId, UserInfo userInfo, PortalSettings portalSettings)
        {
            // Null here as well, not an empty array.
            return null;
        }

        /// <summary>
        /// This provider does not implement categories, so no category is saved.
        /// </summary>
        /// <param name="moduleLevelId">Since this provider returns a single module, moduleLevelId is not used.</param>
        /// <param name="category">Not used.</param>
        /// <param name="userInfo">The userInfo object is not used.</param>
        /// <param name="portalSettings">The portal settings are not used.</param>
        public int NewCategory(string moduleLevelId, NewItemCategory category, UserInfo userInfo, PortalSettings portalSettings)
        {
            // No category is created; 0 is returned for every request.
            return 0;

        }

        #endregion

        #region "Private Methods"

        /// <summary>
        /// This method is used to return if the user is an administrator.
        /// </summary>
        /// <param name="roles">The collection of roles.</param>
        /// <returns>
        /// Returns <see langword="true"/> if the user is an administrator.
        /// </returns>
        private bool IsAdmin(string[] roles)
        {
            // The comparison ignores case, so "Administrators" and "ADMINISTRATORS" both count.
            foreach (string name in roles)
            {
                if (name.ToLower() == "administrators")
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// A user passes on either of two grounds. A superuser or a member of a role named
        /// "administrators" passes whatever the campaign's role list says. Anyone else needs one of
        /// their roles to match an entry exactly, case included.
        /// </summary>
        private bool IsUserPrivileged(UserInfo userInfo, string roles)
        {
            if (userInfo.IsSuperUser || IsAdmin(userInfo.Roles))
            {
                return true;
            }

            bool isPrivileged = false;

            // The stored list is separated by semicolons, so "Editors;Sales" becomes { "Editors",
            // "Sales" }. There is no trimming, so "Editors; Sales" yields " Sales", which never
            // matches "Sales".
            string[] campaignRoles = roles.Split(';');

            // Once any pair of roles matches, the result stays true for the rest of the loop.
            foreach (string userRole in userInfo.Roles)
            {
                foreach (string campaignRole in campaignRoles)
                {
                    if (campaignRole == userRole)
                    {
                        isPrivileged = true;
                        break;
                    }

                    if (isPrivileged)
                    {
                        break;
                    }
                }
            }

            return isPrivileged;
        }

        private string RepairRSSTokens(string Content)
        {
            // This matches from "[RSS::" up to the first following "]". Text outside such tokens
            // is never touched.
            Regex r = new Regex(@"\[RSS::[^]]*\]");
			// Regex.Replace throws ArgumentNullException for null content, so the item must carry
			// content.
			return r.Replace(Content, new MatchEvaluator(RepairRSSToken));
        }

        /// <summary>
        /// Only the matched token is rewritten, so "[RSS::a&amp;amp;b]" becomes "[RSS::a&amp;b]"
        /// while an "&amp;amp;" in the surrounding content stays encoded.
        /// </summary>
        public static string RepairRSSToken(Match match)
        {
            string value = match.Value.Replace("&amp;", "&");

            return value;
        }


        #region Specific CMS Code

		 /// <summary>
		 /// Nothing is written and no error is raised when no row matches or the user lacks the
		 /// campaign roles.
		 /// </summary>
		 public void UpdateCampaign(int CampaignSystemId, string Title, string Content, UserInfo User, PortalSettings PortalSettings)
		 {
              // The campaign's roles are read again here before any write. This way the update
              // depends on the campaign row and the user's roles, not on what the client sent. The
              // row must also match RunType 0 and this portal.
              string sql = "SELECT CampaignSecuredRoles FROM {databaseOwner}{objectQualifier}OnyakAXCampaign (nolock) WHERE RunType = 0 and CampaignSystemID = " + CampaignSystemId.ToString() + " and PortalID = " + PortalSettings.PortalId.ToString();
              IDataReader reader = DataProvider.Instance().ExecuteSQL(sql);

              try
              {
                  int fCampaignSecuredRoles = reader.GetOrdinal("CampaignSecuredRoles");

                  while (reader.Read())
                  {
                      if (IsUserPrivileged(User, reader.GetString(fCampaignSecuredRoles)))
                      {

                    // Subject and body are passed as parameters, not concatenated. Only the
                    // integer id and portal id are written into the SQL text.
                    string sqlstr = "UPDATE {databaseOwner}{objectQualifier}OnyakAXCampaign SET " +
				   "Subject = @Subject, BodyContent=@BodyContent WHERE CampaignSystemId = " + CampaignSystemId.ToString() + " and PortalID = " + PortalSettings.PortalId.ToString();

				    SqlParameter[] parameters = { new SqlParameter("@Subject", Title), new SqlParameter("@BodyContent", Content) };

				    IDataReader updateReader = DataProvider.Instance().ExecuteSQL(sqlstr, parameters);
				    if (updateReader != null)
				    {
				        updateReader.Dispose();
				    }
				    // At most one update is issued, even if the reader returns more rows.
				    break;
			   }
		 }
              }

              finally
              {
                  if (reader != null)
                  {
                      reader.Dispose();
                  }
              }
		 }
        #endregion
        #endregion
    }
}
