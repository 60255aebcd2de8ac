#region Using Directives

using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Hosting;
using System.Data;
using System.Text.RegularExpressions;
using MetaPostProvider.TextHtml;

using DotNetNuke;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Security;
using DotNetNuke.Security.Roles;
using DotNetNuke.Modules.Html;
using Globals = DotNetNuke.Common.Globals;
using System.Security.Permissions;
using DotNetNuke.Application;
using DotNetNuke.Data;
using snt = DotNetNuke.Services.Tokens;

#endregion

namespace DordeTra
{
	public class metaPostTextHtmlProvider : IPublishable
	{
		public string ProviderKey
		{
			get { return MetaPostServices.GetFriendlyNameFromModuleDefinition("Text/HTML"); }
		}
		public string ManifestFilePath
		{
			get { return @"/DesktopModules/prisaDex/manifests/wlwtexthtml.xml"; }
		}
		public string LocalizationFilePath
		{
			get { return @"/DesktopModules/prisaDex/App_LocalResources/prisaDexTextHtml"; }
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
			get { return string.Empty; }
		}
		public string FooterScriptIncludePath
		{
			get { return "/DesktopModules/prisaDex/js/mg.js?://"; }
		}

		public ModuleInfoStruct[] GetModulesForUser(UserInfo userInfo, PortalSettings portalSettings, string providerKey)
		{
			ModuleInfoStruct[] modules = new ModuleInfoStruct[1];

			ModuleInfoStruct module = new ModuleInfoStruct();
			module.ModuleLevelId = portalSettings.PortalId.ToString();
			module.ModuleName = portalSettings.PortalName;

			module.Url = MetaPostServices.GetRedirectUrl(providerKey, portalSettings.HomeTabId);

			modules[0] = module;

			return modules;
		}

		public Item[] GetRecentItems(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, int numberOfItems, RecentItemsRequestType requestType, string providerKey)
		{
			MetaPostServices.AuthorizeUser(AuthorizationType.UserName, portalSettings.PortalId.ToString(), this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

			List<Item> itemList = new List<Item>();

			List<DnnModuleInfoStruct> blogs = MetaPostServices.GetEditableModules(providerKey, userInfo.UserID, portalSettings.PortalId);

			if (numberOfItems >= 500 || numberOfItems == 20)
			{
				numberOfItems = int.MaxValue;
			}

			if (blogs.Count > 0)
			{
				Int32 i = 0;
				foreach (DnnModuleInfoStruct blog in blogs)
				{
					Item item = new Item();
					item.ItemId = blog.ModuleId.ToString();
					string itemUrl = blog.TabPath.Replace("//", "/");
					if (itemUrl.Length > 1 && itemUrl.Substring(0, 1) == "/")
						itemUrl = itemUrl.Substring(1);
					item.Title = blog.ModuleTitle;

					item.Content = itemUrl;


					item.DateCreated = blog.CreatedDate;
					item.Link = Globals.NavigateURL(blog.TabId);
					itemList.Add(item);
					i++;
					if (i >= numberOfItems)
						break;
				}
			}
			else
			{
				throw new MetaPostException("NoModulesForUser", "There are no News Article modules associated with this user account.  Please enter a user account which has been associated with a blog.");
			}
			return itemList.ToArray();
		}

		public Item GetItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
		{
			MetaPostServices.AuthorizeUser(AuthorizationType.UserName, portalSettings.PortalId.ToString(), this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

			Item item = new Item();

			int intItemId = Convert.ToInt32(itemId);

			var returningItem = this.GetHtmlText(intItemId);

			item.Title = HttpUtility.HtmlDecode(returningItem.Title) ?? "";
			item.Content = HttpUtility.HtmlDecode(returningItem.DesktopHtml);
			item.Summary = HttpUtility.HtmlDecode(returningItem.DesktopSummary);
			item.DateCreated = returningItem.CreatedDate;
			item.ItemId = intItemId;

			UserController uc = new UserController();
			UserInfo author = uc.GetUser(portalSettings.PortalId, returningItem.CreatedByUser);
			item.AuthorId = (author == null) ? string.Empty : author.DisplayName;

			// We need to replace our special tokens with physical paths
			item.Content = Globals.ManageUploadDirectory(item.Content, portalSettings.HomeDirectory);

			return item;
		}

		/// <param name="moduleLevelId">Module or Tab ID from the manifest</param>
		/// <param name="userInfo">UserInfo</param>
		/// <param name="portalSettings">PortalSettings</param>
		/// <param name="item">Item</param>
		public string NewItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
		{
			MetaPostServices.AuthorizeUser(AuthorizationType.UserName, moduleLevelId, this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

			// Get a list of images used in the item and remove the special token
			List<string> imageList = MetaPostServices.GetImageListFromItem(ref item);


			string moduleId = string.Empty;

			if (item.StyleDetectionPost == true)
			{
				MetaPostServices.AuthorizeUser(AuthorizationType.ModuleId, item.StyleId, MetaPostServices.GetModulesForUser(this.ProviderKey, userInfo.UserID, portalSettings.PortalId));
				try
				{
					ProviderStructs.HtmlInfoStruct returningItem = this.GetHtmlText(Convert.ToInt32(item.StyleId));
					string originalHtml = returningItem.DesktopHtml;
					string originalTitle = returningItem.Title;

					MetaPostServices.SetTempStyleValue(userInfo.UserID, "styleId", item.StyleId);
					MetaPostServices.SetTempStyleValue(userInfo.UserID, "content", originalHtml);
					MetaPostServices.SetTempStyleValue(userInfo.UserID, "title", originalTitle);

					if (string.IsNullOrEmpty(returningItem.DesktopHtml))
					{
						this.AddHtmlText(Convert.ToInt32(item.StyleId), HttpUtility.HtmlEncode(item.Content), HttpUtility.HtmlEncode(item.Summary), userInfo.UserID,
							item.Publish, portalSettings.PortalId);

						this.UpdateHtmlText(Convert.ToInt32(item.StyleId), item.Title, HttpUtility.HtmlEncode(item.Content), HttpUtility.HtmlEncode(item.Summary), userInfo.UserID,
						   item.Publish, portalSettings.PortalId);
					}
					else
					{
						UpdateHtmlText(Convert.ToInt32(item.StyleId), item.Title, HttpUtility.HtmlEncode(item.Content), HttpUtility.HtmlEncode(item.Summary), userInfo.UserID,
						   item.Publish, portalSettings.PortalId);


					}


					// Update the cache
					ModuleController ctrl = new ModuleController();

					ModuleInfo moduleInfo = ctrl.GetModule(Convert.ToInt32(item.StyleId), Null.NullInteger, false);
					MetaPostServices.SetTempInstallUrl(this.ProviderKey, Globals.NavigateURL(moduleInfo.TabID));

					MetaPostServices.RefreshCache(moduleInfo, ctrl);

					moduleId = item.StyleId;

				}
				catch
				{
					throw;
				}
			}
			else
			{
				throw new MetaPostException("FeatureNotImplemented", "This feature is currently not implemented.");
			}

			MetaPostServices.SaveItemImages(Convert.ToInt32(moduleId), imageList, this.ProviderKey, portalSettings, userInfo.UserID);

			return moduleId;
		}

		public bool EditItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
		{
			MetaPostServices.AuthorizeUser(AuthorizationType.UserName, portalSettings.PortalId.ToString(), this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));
			MetaPostServices.AuthorizeUser(AuthorizationType.ModuleId, Convert.ToString(item.ItemId), MetaPostServices.GetModulesForUser(this.ProviderKey, userInfo.UserID, portalSettings.PortalId));

			// Get a list of images used in the item and remove the special token
			List<string> imageList = MetaPostServices.GetImageListFromItem(ref item);

			this.ExtractSummaryFromExtendedContent(ref item);

			item.Content = Regex.Replace(item.Content, "/m\\.gif", "/m.gif?://");
			item.Content = Regex.Replace(item.Content, @"(?<firstpart>ca0c21fbdc85f6a1597417732d450607\.ashx[^""|>]*)", "$1&x=://");

			this.UpdateHtmlText(Convert.ToInt32(item.ItemId),
				item.Title,
				HttpUtility.HtmlEncode(item.Content),
				HttpUtility.HtmlEncode(item.Summary),
				userInfo.UserID,
				item.Publish,
				portalSettings.PortalId);

			// save the images and add tokens to them
			MetaPostServices.SaveItemImages(Convert.ToInt32(item.ItemId), imageList, this.ProviderKey, portalSettings, userInfo.UserID);

			// Update the cache
			ModuleController ctrl = new ModuleController();

			ModuleInfo moduleInfo = ctrl.GetModule(Convert.ToInt32(item.ItemId), Null.NullInteger, false);
			MetaPostServices.RefreshCache(moduleInfo, ctrl);

			MetaPostServices.SetTempInstallUrl(this.ProviderKey, Globals.NavigateURL(moduleInfo.TabID));
			return true;
		}

		public bool DeleteItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
		{
			MetaPostServices.AuthorizeUser(AuthorizationType.UserName, portalSettings.PortalId.ToString(), this.GetModulesForUser(userInfo, portalSettings, this.ProviderKey));

			string styleId = string.Empty;
			string styleValue = string.Empty;
			string titleValue = string.Empty;
			try
			{
				styleId = MetaPostServices.GetTempStyleValue(userInfo.UserID, "styleId");
				styleValue = MetaPostServices.GetTempStyleValue(userInfo.UserID, "content");
				titleValue = MetaPostServices.GetTempStyleValue(userInfo.UserID, "title");
				if (string.IsNullOrEmpty(styleValue))
					styleValue = "";
			}
			catch
			{ }

			if ((!String.IsNullOrEmpty(styleId)))
			{
				try
				{
					ProviderStructs.HtmlInfoStruct returningItem = this.GetHtmlText(Convert.ToInt32(styleId));

					this.UpdateHtmlText(Convert.ToInt32(styleId), titleValue, styleValue, HttpUtility.HtmlEncode(returningItem.DesktopSummary), returningItem.CreatedByUser, true, portalSettings.PortalId);

				}
				catch
				{
					return false;
				}
			}
			else
			{
				throw new MetaPostException("FeatureNotImplemented", "This feature is currently not implemented.");
			}
			return true;
		}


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
			return 0;
		}

		public void AddHtmlText(int moduleId, string desktopHtml, string desktopSummary, int userId, bool isPublished, int portalId)
		{
			var dnnVersion = MetaPostServices.GetDnnVersion();

			if (dnnVersion < 5.01m)
			{
				object[] parameters = {
					  moduleId
					, desktopHtml
					, desktopSummary
					, userId
				};

				DataProvider.Instance().ExecuteNonQuery("AddHtmlText", parameters);
				return;
			}

			// If we are here, we are on DNN 5.01 and above
			int stateId = GetStateId(isPublished, moduleId, portalId);

			const int version = 5;

			object[] parameters60 = {
					moduleId
				  , desktopHtml
				  , stateId
				  , isPublished
				  , userId
				  , version
			};

			DataProvider.Instance().ExecuteNonQuery("AddHtmlText", parameters60);
		}

		private void ExtractSummaryFromExtendedContent(ref Item item)
		{
			if (!String.IsNullOrEmpty(item.ExtendedContent))
			{
				item.Summary = item.Content;
				item.Content = item.ExtendedContent;
			}
		}

		public ProviderStructs.HtmlInfoStruct GetHtmlText(int moduleId)
		{
			var returningItem = new ProviderStructs.HtmlInfoStruct();

			decimal dnnVersion = MetaPostServices.GetDnnVersion();

			if (dnnVersion >= 5.01m)
			{
				using (IDataReader dr = DataProvider.Instance().ExecuteReader("prisaDex_GetHtmlText", moduleId))
				{
					while (dr.Read())
					{
						returningItem.ModuleId = dr.GetInt32(dr.GetOrdinal("ModuleId"));
						returningItem.DesktopHtml = dr.GetString(dr.GetOrdinal("Content"));
						returningItem.DesktopSummary = String.Empty;
						returningItem.CreatedByUser = dr.GetInt32(dr.GetOrdinal("CreatedByUserId"));
						returningItem.CreatedDate = dr.GetDateTime(dr.GetOrdinal("CreatedOnDate"));
					}
				}
			}
			else
			{
				using (IDataReader dr = DataProvider.Instance().ExecuteReader("GetHtmlText", moduleId))
				{
					while (dr.Read())
					{
						returningItem.ModuleId = dr.GetInt32(dr.GetOrdinal("ModuleId"));
						returningItem.DesktopHtml = dr.GetString(dr.GetOrdinal("DesktopHtml"));
						returningItem.DesktopSummary = !(dr.IsDBNull(dr.GetOrdinal("DesktopSummary"))) ? dr.GetString(dr.GetOrdinal("DesktopSummary")) : "";
						returningItem.CreatedByUser = dr.GetInt32(dr.GetOrdinal("CreatedByUser"));
						returningItem.CreatedDate = dr.GetDateTime(dr.GetOrdinal("CreatedDate"));
					}
				}
			}

			// Let's get the title if this one has it
			ModuleController ctrl = new ModuleController();
			ModuleInfo moduleInfo = ctrl.GetModule(moduleId, Null.NullInteger);

			returningItem.Title = moduleInfo.ModuleTitle;

			return returningItem;
		}

		public void UpdateHtmlText(int moduleId, string title, string desktopHtml, string desktopSummary, int userID, bool isPublished, int portalId)
		{
			var dnnVersion = MetaPostServices.GetDnnVersion();

			if (dnnVersion < 5.01m)
			{
				object[] parameters = {
							 moduleId
						   , desktopHtml
						   , desktopSummary
						   , userID
						};

				var returningItem = this.GetHtmlText(moduleId);

				if (returningItem.ModuleId != 0)
				{
					DataProvider.Instance().ExecuteNonQuery("UpdateHtmlText", parameters);
				}
				else
				{
					DataProvider.Instance().ExecuteNonQuery("AddHtmlText", parameters);
				}
			}
			else if (dnnVersion < 6.01m)
			{

				int itemId = GetDraftItemID(moduleId);


				if (isPublished == false && itemId != -1)
				{
					int stateId = GetStateId(isPublished, moduleId, portalId);
					object[] parameters60 = {
						 itemId
					   , desktopHtml
					   , stateId
					   , isPublished
					   , userID
					};
					DataProvider.Instance().ExecuteNonQuery("UpdateHtmlText", parameters60);
				}
				else
				{
					AddHtmlText(moduleId, desktopHtml, desktopSummary, userID, isPublished, portalId);
				}
			}
			else
			{
				int itemId = GetDraftItemID(moduleId);
				HtmlTextController htmlTextController = new HtmlTextController();
				HtmlTextInfo textInfo = htmlTextController.GetHtmlText(moduleId, itemId);
				int stateId = GetStateId(isPublished, textInfo);

				textInfo.Content = desktopHtml;
				textInfo.StateID = stateId;
				textInfo.IsPublished = isPublished;
				textInfo.ItemID = itemId;
				htmlTextController.UpdateHtmlText(textInfo, 100);

			}

			ModuleController ctrl = new ModuleController();
			ModuleInfo moduleInfo = ctrl.GetModule(moduleId, Null.NullInteger);

			moduleInfo.ModuleTitle = HttpUtility.HtmlDecode(title);

			ctrl.UpdateModule(moduleInfo);
		}

		private int GetDraftItemID(int moduleId)
		{
			int itemId = -1;
			using (IDataReader dr = DataProvider.Instance().ExecuteReader("prisaDex_GetHtmlText", moduleId))
			{
				while (dr.Read())
				{
					dr.GetInt32(dr.GetOrdinal("StateID"));
					itemId = dr.GetInt32(dr.GetOrdinal("ItemID"));
				}
			}
			return itemId;
		}

		private static int GetStateId(bool isPublished, HtmlTextInfo textInfo)
		{
			int stateId;
			if (!isPublished)
			{
				// Item is set to Unpublished; always save to draft
				stateId = 2;
			}
			else if (textInfo.WorkflowID == 1)
			{
				// Direct Publish
				stateId = 1;
			}
			else
			{
				// Workflow                        
				stateId = 3;
			}
			return stateId;
		}

		private static int GetStateId(bool isPublished, int moduleId, int portalId)
		{
			int stateId;
			var controller = new ModuleController();
			var module = controller.GetModule(moduleId, Null.NullInteger, false);
			var tabModuleId = module.TabModuleID;
			var settings = controller.GetTabModuleSettings(tabModuleId);

			Dictionary<string, string> portalSettings = PortalController.GetPortalSettingsDictionary(portalId);

			string portalSettingsWorkFlowId;
			portalSettings.TryGetValue("WorkflowID", out portalSettingsWorkFlowId);

			var workflowIdString = settings["WorkflowID"] as string;
			int workflowId = 0;
			if (!String.IsNullOrEmpty(workflowIdString))
				int.TryParse(workflowIdString, out workflowId);

			if (!isPublished)
			{
				// Item is set to Unpublished; always save to draft
				stateId = 2;
			}
			else if ((portalSettingsWorkFlowId != null && (!String.IsNullOrEmpty(portalSettingsWorkFlowId) && portalSettingsWorkFlowId == "1")) && (workflowId != 2))
			{
				// Direct Publish
				stateId = 1;
			}
			else if (workflowId == 1)
			{
				// Direct Publish
				stateId = 1;
			}
			else
			{
				// Workflow                        
				stateId = 3;
			}
			return stateId;
		}


	}
}
