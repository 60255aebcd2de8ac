/*
 * Exposes a portal's content module records to a remote publishing client through IPublishable, so
 * the client can list, read and edit items and pick categories that map to module settings, roles
 * and locales. Reads turn ContentController records into Item objects: the body is HTML-decoded
 * and its [PORTALFILEID=n] tokens become absolute image URLs. Edits go the other way: img src
 * attributes under the portal home directory become those tokens, the body is HTML-encoded, and
 * the content is saved along with a per-locale title setting. GetItem and EditItem set the
 * _portalSettings field before any regex pass, because the match callbacks read it. A
 * style-detection post first stores the old content, title and style id as per-user temp values
 * and then overwrites the portal-language, all-visitors record; DeleteItem restores that record
 * from the temp values.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Text;
using System.Text.RegularExpressions;
using System.IO;
using System.Collections;
using System.Globalization;

using DotNetNuke;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;

using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Services.Localization;
using DotNetNuke.Entities.Modules.Communications;

using DotNetNuke.Security;
using DotNetNuke.Security.Roles;

using DotNetNuke.Services.FileSystem;
using FileInfo = DotNetNuke.Services.FileSystem.FileInfo;

using pnc.Publisher.Content;
using DordeTra;

namespace DordeTra
{
	/// <summary>
	/// Each method creates its own controllers. The only state kept between calls is
	/// _portalSettings, which links a public method to the regex callbacks it triggers.
	/// </summary>
	public class metaPostMagicContentProvider : IPublishable
	{
		/// <summary>
		/// Set by GetItem and EditItem just before their regex replacements. GetFileIDString and
		/// GetFilePath dereference it, so calling them before it is set throws
		/// NullReferenceException.
		/// </summary>
		private PortalSettings _portalSettings;
		#region IPublishable Members

		/// <summary>
		/// Friendly module-definition name. It is the key for the upload paths, the module lookups
		/// for authorization and the temp install URL.
		/// </summary>
		public string ProviderKey
		{
			get
			{
				return MetaPostServices.GetFriendlyNameFromModuleDefinition("pnc: Content");
			}
		}

		public string ManifestFilePath
		{
			get
			{
				return "/DesktopModules/itcMetaPost/manifests/wlwmagiccontent.xml";
			}
		}

		public string LocalizationFilePath
		{
			get
			{
				return "/DesktopModules/itcMetaPost/App_LocalResources/itcMetaPostMagicContent";
			}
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

		/// <summary>
		/// Returns exactly one entry for the whole portal, whatever the user. The module level id
		/// is the portal id as a string; for example, portal 0 named "Site" with key "K" gives the
		/// name "Site - K" and a redirect URL to the home tab.
		/// </summary>
		public ModuleInfoStruct[] GetModulesForUser(UserInfo userInfo, PortalSettings portalSettings, string providerKey)
		{
			ModuleInfoStruct[] modules = new ModuleInfoStruct[1];
			ModuleInfoStruct module = new ModuleInfoStruct();
			module.ModuleLevelId = portalSettings.PortalId.ToString();
			module.ModuleName = portalSettings.PortalName + " - " + providerKey;
			module.Url = MetaPostServices.GetRedirectUrl(providerKey, portalSettings.HomeTabId);
			modules[0] = module;
			return modules;
		}

		/// <summary>
		/// Walks the user's editable modules in order and turns each content record into an item. A
		/// single counter spans all modules, so the total is capped at numberOfItems. The check
		/// runs after each add, so numberOfItems of 0 still returns one item when the first module
		/// has content.
		/// </summary>
		public Item[] GetRecentItems(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, int numberOfItems, RecentItemsRequestType requestType, string providerKey)
		{
			List<Item> items = new List<Item>();
			// An empty list is not returned quietly: the else branch throws a MetaPostException
			// instead.
			List<DnnModuleInfoStruct> userModules = MetaPostServices.GetEditableModules(providerKey, userInfo.UserID, portalSettings.PortalId);
			if (userModules.Count > 0)
			{
				int count = 0;
				foreach (DnnModuleInfoStruct userModuleInfo in userModules)
				{
					ContentController cc = new ContentController();
					ArrayList contentList = cc.GetContentByModule(userModuleInfo.ModuleId);
					ModuleController modc = new ModuleController();
					Hashtable moduleSettings = modc.GetModuleSettings(userModuleInfo.ModuleId);

					foreach (ContentInfo contentInfo in contentList)
					{
						Item item = new Item();

						// The title is read from the module settings under a key built from the
						// record's locale LCID; it is empty when no such setting exists.
						string title = GetModuleTitle(moduleSettings, contentInfo.Locale);

						// now we need a role string-- replace the GENERIC role with the actual translated value for GENERICROLE
						// we need this because the MagicContent module stores GENERICROLE as "GENERIC" no matter what our locale is
						string role = MetaPostServices.GetString("GenericRole", "All Visitors", LocalizationFilePath, portalSettings.DefaultLanguage);
						string roleString = contentInfo.Role.Replace("GENERIC", role);

						item.ItemId = contentInfo.ItemId;
						string redirectUrl = userModuleInfo.TabPath.Replace("//", "/");
						if (redirectUrl.Length > 1 && redirectUrl.Substring(0, 1) == "/")
							redirectUrl = redirectUrl.Substring(1);

						// For example, locale "en-US", role "GENERIC" and title "Welcome" give
						// "en-US - All Visitors - Welcome" with the default resource string. The
						// item content is only the title plus a space, not the stored body.
						item.Title = contentInfo.Locale + " - " + roleString + " - " + title;
						item.Content = title + " ";
						item.DateCreated = contentInfo.CreatedDate;
						item.Link = Globals.NavigateURL(userModuleInfo.TabId);
						items.Add(item);
						count++;
						// The inner break stops the record loop; the outer check at the module
						// loop ends the whole walk once the cap is hit.
						if (count >= numberOfItems) { break; }
					}
					if (count >= numberOfItems) { break; }
				}
			}
			else
			{
				throw new MetaPostException("NoModulesForUser", "There are no Magic Content modules associated with this user account.  Please enter a user account which has been associated with a blog.");
			}

			return items.ToArray();
		}


		/// <summary>
		/// Gets an item based on the itemId
		/// </summary>
		/// <param name="itemId"></param>
		/// <param name="userInfo"></param>
		/// <param name="portalSettings"></param>
		/// <param name="itemType"></param>
		/// <returns></returns>
		public Item GetItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
		{
			Item item = new Item();
			ContentController cc = new ContentController();
			// Convert.ToInt32 throws FormatException for a non-numeric id, and OverflowException
			// for one too large for Int32.
			ContentInfo contentInfo = cc.GetContentByID(Convert.ToInt32(itemId));
			List<string> categories = new List<string>();

			// now we need to get the module info to determine
			// certain module properties
			ModuleController modc = new ModuleController();
			// Each of the three settings adds its localized category name only when its value is
			// exactly the string "True", which is how UpdateModuleSettingsPassedThroughCategories
			// writes it via bool.ToString.
			Hashtable moduleSettings = modc.GetModuleSettings(contentInfo.ModuleId);

			// is the module hidden for registered users
			if (moduleSettings["PNC_CONTENT_HIDEFORREGISTERED"] != null && moduleSettings["PNC_CONTENT_HIDEFORREGISTERED"].ToString() == "True")
			{
				categories.Add(MetaPostServices.GetString("HideContent", "Hide for Registered", LocalizationFilePath, portalSettings.DefaultLanguage));
			}

			// is the last update by displayed
			if (moduleSettings["PNC_CONTENT_SHOWLASTUPDATED_BY"] != null && moduleSettings["PNC_CONTENT_SHOWLASTUPDATED_BY"].ToString() == "True")
			{
				categories.Add(MetaPostServices.GetString("ShowLastUpdatedBy", "Show Last Updated By", LocalizationFilePath, portalSettings.DefaultLanguage));
			}

			// is the last update at displayed
			if (moduleSettings["PNC_CONTENT_SHOWLASTUPDATED_AT"] != null && moduleSettings["PNC_CONTENT_SHOWLASTUPDATED_AT"].ToString() == "True")
			{
				categories.Add(MetaPostServices.GetString("ShowLastUpdatedOn", "Show Last Updated On", LocalizationFilePath, portalSettings.DefaultLanguage));
			}

			// now we need a role string-- replace the GENERIC role with the actual translated value for GENERICROLE
			// we need this because the MagicContent module stores GENERICROLE as "GENERIC" no matter what our locale is
			string role = MetaPostServices.GetString("GenericRole", "All Visitors", LocalizationFilePath, portalSettings.DefaultLanguage);
			string roleString = contentInfo.Role.Replace("GENERIC", role);

			// The role and locale go in as plain names, so the client sees them among the item's
			// categories.
			categories.Add(roleString);
			categories.Add(contentInfo.Locale);

			item.Categories = categories.ToArray();
			item.Title = GetModuleTitle(contentInfo.ModuleId, contentInfo.Locale);
			// Must be assigned before ProcessFileIds, whose callback reads the home directory and
			// portal id from this field.
			this._portalSettings = portalSettings;
			// The stored body is HTML-encoded (EditItem encodes before saving), so it is decoded
			// first. Tokens are then swapped for absolute URLs, or for an empty string when the
			// file id is unknown.
			item.Content = ProcessFileIds(HttpUtility.HtmlDecode(contentInfo.Content));
			item.DateCreated = contentInfo.CreatedDate;
			item.ItemId = contentInfo.ItemId;
			return item;
		}

		/// <summary>
		/// Updates an existing item on the site.
		/// </summary>
		/// <param name="moduleLevelId"></param>
		/// <param name="userInfo"></param>
		/// <param name="portalSettings"></param>
		/// <param name="item"></param>
		/// <returns></returns>
		public bool EditItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
		{
			ContentController cc = new ContentController();
			ContentInfo contentInfo = cc.GetContentByID(Convert.ToInt32(item.ItemId));
			// Authorization runs before any write. The content record's module id must be among
			// the modules returned for this user and provider key.
			MetaPostServices.AuthorizeUser(AuthorizationType.ModuleId, contentInfo.ModuleId.ToString(), MetaPostServices.GetModulesForUser(ProviderKey, userInfo.UserID, portalSettings.PortalId));

			ModuleController modc = new ModuleController();

			// The image list is taken before the body's img tags are rewritten below.
			List<string> imageList = MetaPostServices.GetImageListFromItem(ref item);
			// All three display flags are overwritten, so any flag whose category the client did
			// not send is switched off.
			UpdateModuleSettingsPassedThroughCategories(item.Categories, contentInfo.ModuleId, portalSettings);

			// store the images
			MetaPostServices.SaveItemImages(Convert.ToInt32(item.ItemId), imageList, ProviderKey, portalSettings, userInfo.UserID);

			// save the image id's so we can update our links later
			this._portalSettings = portalSettings;

			// replace the images
			string regexImgSrc = "(?<firstpart><img[^>]+?src=\")(?:https?://[^/\"]+)?(?<src>" + portalSettings.HomeDirectory + "[^\"]+?)(?<thirdpart>\"[^>]*?>)";
			RegexOptions options = RegexOptions.IgnoreCase | RegexOptions.Singleline;
			item.Content = System.Text.RegularExpressions.Regex.Replace(item.Content, regexImgSrc, new MatchEvaluator(this.ReplaceImageTokens), options);

			// The content is HTML-encoded here and decoded again in GetItem.
			UpdateContentAndTitle(contentInfo, item.Title, HttpUtility.HtmlEncode(item.Content), ref portalSettings);
			// Records a language-specific page URL for the module so the client can be sent to it.
			SetTempInstallUrl(contentInfo, modc);
			return true;
		}

		/// <summary>
		/// Saves a style detection post to the site
		/// </summary>
		/// <param name="moduleLevelId"></param>
		/// <param name="userInfo"></param>
		/// <param name="portalSettings"></param>
		/// <param name="item"></param>
		/// <returns></returns>
		public string NewItem(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings, Item item)
		{
			// Pulled before the branch so the images can be linked to the returned id at the end.
			List<string> imageList = MetaPostServices.GetImageListFromItem(ref item);

			string itemId = string.Empty;
			// Only style-detection posts are handled. Any other new post throws, because content
			// records are only edited, never created, here.
			if (item.StyleDetectionPost == true)
			{
				try
				{
					// StyleId is treated as a module id, both for authorization and for the record
					// lookup below.
					MetaPostServices.AuthorizeUser(AuthorizationType.ModuleId, item.StyleId, MetaPostServices.GetModulesForUser(ProviderKey, userInfo.UserID, portalSettings.PortalId));
					ModuleController modc = new ModuleController();
					// Picks the record for all visitors in the portal's default language. It
					// throws if the module has none.
					ContentInfo contentInfo = GetContentInfoFromStyleId(Convert.ToInt32(item.StyleId), portalSettings);

					if (item.StyleDetectionPost == true)
					{
						// The title and content read here are the values before the overwrite;
						// DeleteItem writes them back later.
						string title = GetModuleTitle(contentInfo.ModuleId, contentInfo.Locale);

						// save the temp values
						MetaPostServices.SetTempStyleValue(userInfo.UserID, "styleId", item.StyleId);
						// The stored content is still HTML-encoded, so DeleteItem can pass it
						// straight back to UpdateContentAndTitle unchanged.
						MetaPostServices.SetTempStyleValue(userInfo.UserID, "content", contentInfo.Content);
						MetaPostServices.SetTempStyleValue(userInfo.UserID, "title", title);
					}

					// update the content
					UpdateContentAndTitle(contentInfo, item.Title, HttpUtility.HtmlEncode(item.Content), ref portalSettings);
					// Runs after the overwrite, so the install URL points at the page showing the
					// styled post.
					SetTempInstallUrl(contentInfo, modc);
					// The returned id is the content record id, which DeleteItem later receives to
					// restore the record.
					itemId = contentInfo.ItemId.ToString();
				}
				catch (Exception ex)
				{
					throw ex;
				}
			}
			else
			{
				throw new MetaPostException("AddNotImplemented", "Adding a new item is not currently supported with the Magic Content provider."
 + "  To edit content, open an existing item.");
			}

			// now associate the uploaded images to the item
			MetaPostServices.SaveItemImages(Convert.ToInt32(itemId), imageList, ProviderKey, portalSettings, userInfo.UserID);

			// Images are linked to the record only after the update has succeeded, using the id
			// just returned.
			return itemId;
		}

		/// <summary>
		/// Acts only as the undo for a style-detection post. It rewrites the record with the temp
		/// content and title instead of removing anything.
		/// </summary>
		public bool DeleteItem(string itemId, UserInfo userInfo, PortalSettings portalSettings, ItemType itemType)
		{
			string styleId = string.Empty,
				// it's not guaranteed that we have previous content
				content = string.Empty,
				title = string.Empty;
			try
			{
				styleId = MetaPostServices.GetTempStyleValue(userInfo.UserID, "styleId");
				content = MetaPostServices.GetTempStyleValue(userInfo.UserID, "content");
				title = MetaPostServices.GetTempStyleValue(userInfo.UserID, "title");
				// Null content becomes an empty string, so the restore writes an empty body rather
				// than passing null.
				if (String.IsNullOrEmpty(content))
				{
					content = "";
				}
			}
			catch
			{
				// the temporary style values have expired
			}
			// An empty style id, because there was no earlier style post or the temp values are
			// gone, leads to the exception below.
			if (!string.IsNullOrEmpty(styleId))
			{
				ContentInfo styledContent = new ContentController().GetContentByID(Convert.ToInt32(itemId));
				// A missing record passes a null module id to the authorization check.
				MetaPostServices.AuthorizeUser(AuthorizationType.ModuleId, (styledContent == null) ? null : styledContent.ModuleId.ToString(), MetaPostServices.GetModulesForUser(ProviderKey, userInfo.UserID, portalSettings.PortalId));
				try
				{
					ContentController cc = new ContentController();
					// Failures while restoring are swallowed, and the method still returns true at
					// the end.
					ContentInfo contentInfo = cc.GetContentByID(Convert.ToInt32(itemId));

					// restore the previous contents
					UpdateContentAndTitle(contentInfo, title, content, ref portalSettings);
				}
				catch
				{
					// if there's an error it's fine because we can't set the style back to previous 
					// values or delete the module
				}
			}
			else
			{
				throw new MetaPostException("DeleteNotImplemented", "Deleting an item is not currently supported with the Magic Content provider."
				+ "  You may use the web interface to delete a Magic Content module from a page.");
			}

			return true;
		}

		/// <summary>
		/// Builds a flat array in which ParentId links form two levels: Module Settings and Roles
		/// and Locales at the top, with children below.
		/// </summary>
		public ItemCategoryInfo[] GetCategories(string moduleLevelId, UserInfo userInfo, PortalSettings portalSettings)
		{
			// these numbers start at 2000000 to give us plenty of room
			// between pre-defined categories (must also add these to our treatment of "retreivng the item")
			RoleController roleController = new RoleController();
			ArrayList roles = roleController.GetPortalRoles(portalSettings.PortalId);
			LocaleCollection enabledLocales = Localization.GetEnabledLocales();
			// The size is exact: seven fixed entries, then one per role, then one per enabled
			// locale, filled in that order by the loops below. For example, 4 roles and 2 locales
			// give 13 slots.
			int categoriesCount = 7 + enabledLocales.Count + roles.Count;
			ItemCategoryInfo[] itemCategories = new ItemCategoryInfo[categoriesCount];

			ItemCategoryInfo info = new ItemCategoryInfo();

			info.CategoryId = 2000001;
			info.CategoryName = MetaPostServices.GetString("ModuleSettings", "Module Settings", LocalizationFilePath, portalSettings.DefaultLanguage);
			info.Description = info.CategoryName;
			info.HtmlUrl = "http://www.blog-categories.example/" + info.CategoryId.ToString();
			info.RssUrl = "http://www.blog-categories.example/" + info.CategoryId.ToString();
			itemCategories[0] = info;

			info = new ItemCategoryInfo();
			info.CategoryId = 2000002;
			info.CategoryName = MetaPostServices.GetString("HideContent", "Hide for Registered", LocalizationFilePath, portalSettings.DefaultLanguage);
			info.Description = info.CategoryName;
			info.HtmlUrl = "http://www.blog-categories.example/" + info.CategoryId.ToString();
			info.RssUrl = "http://www.blog-categories.example/" + info.CategoryId.ToString();
			// The three display flags are children of Module Settings (2000001). Their ids are the
			// ones GetItemCategories reports for the set flags.
			info.ParentId = 2000001;
			itemCategories[1] = info;

			info = new ItemCategoryInfo();
			info.CategoryId = 2000003;
			info.CategoryName = MetaPostServices.GetString("ShowLastUpdatedBy", "Show Last Updated By", LocalizationFilePath, portalSettings.DefaultLanguage);
			info.Description = info.CategoryName;
			info.HtmlUrl = "http://www.blog-categories.example/" + info.CategoryId.ToString();
			info.RssUrl = "http://www.blog-categories.example/" + info.CategoryId.ToString();
			info.ParentId = 2000001;
			itemCategories[2] = info;

			info = new ItemCategoryInfo();
			info.CategoryId = 2000004;
			info.CategoryName = MetaPostServices.GetString("ShowLastUpdatedOn", "Show Last Updated On", LocalizationFilePath, portalSettings.DefaultLanguage);
			info.Description = info.CategoryName;
			info.HtmlUrl = "http://www.blog-categories.example/" + info.CategoryId.ToString();
			info.RssUrl = "http://www.blog-categories.example/" + info.CategoryId.ToString();
			info.ParentId = 2000001;
			itemCategories[3] = info;

			info = new ItemCategoryInfo();
			info.CategoryId = 2000005;
			info.CategoryName = MetaPostServices.GetString("Roles", "Roles", LocalizationFilePath, portalSettings.DefaultLanguage);
			info.Description = info.CategoryName;
			info.HtmlUrl = "http://www.blog-categories.example/" + info.CategoryId.ToString();
			info.RssUrl = "http://www.blog-categories.example/" + info.CategoryId.ToString();
			itemCategories[4] = info;

			info = new ItemCategoryInfo();
			// The all-visitors entry uses id 2000007 and sits under Roles (2000005), matching the
			// id GetItemCategories gives a GENERIC role.
			info.CategoryId = 2000007;
			info.CategoryName = MetaPostServices.GetString("GenericRole", "All Visitors", LocalizationFilePath, portalSettings.DefaultLanguage);
			info.Description = info.CategoryName;
			info.HtmlUrl = "http://www.blog-categories.example/" + info.CategoryId.ToString();
			info.RssUrl = "http://www.blog-categories.example/" + info.CategoryId.ToString();
			info.ParentId = 2000005;
			itemCategories[5] = info;

			info = new ItemCategoryInfo();
			info.CategoryId = 2000006;
			info.CategoryName = MetaPostServices.GetString("Locales", "Locales", LocalizationFilePath, portalSettings.DefaultLanguage);
			info.Description = info.CategoryName;
			info.HtmlUrl = "http://www.blog-categories.example/" + info.CategoryId.ToString();
			info.RssUrl = "http://www.blog-categories.example/" + info.CategoryId.ToString();
			itemCategories[6] = info;

			int categoryIndex = 7;
			ItemCategoryInfo roleCategory;
			foreach (RoleInfo roleInfo in roles)
			{
				roleCategory = new ItemCategoryInfo();
				// The id is "1111" followed by the role id, parsed as Int32. For example, RoleID 5
				// gives 11115. Seven or more role-id digits exceed Int32 and Convert.ToInt32
				// throws OverflowException.
				roleCategory.CategoryId = Convert.ToInt32("1111" + roleInfo.RoleID.ToString());
				roleCategory.CategoryName = roleInfo.RoleName;
				roleCategory.Description = roleCategory.CategoryName;
				roleCategory.HtmlUrl = "http://www.blog-categories.example/" + roleCategory.CategoryId.ToString();
				roleCategory.RssUrl = "http://www.blog-categories.example/" + roleCategory.CategoryId.ToString();
				roleCategory.ParentId = 2000005;
				itemCategories[categoryIndex] = roleCategory;
				categoryIndex++;
			}

			ItemCategoryInfo localeCategory;
			foreach (string locale in enabledLocales.Keys)
			{
				Locale enabledLocale = enabledLocales[locale];
				localeCategory = new ItemCategoryInfo();
				CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture(enabledLocale.Code);
				// The id is "9999" followed by the LCID of the specific culture. For example,
				// "en-US" (LCID 1033) gives 99991033, the same form GetItemCategories builds.
				localeCategory.CategoryId = Convert.ToInt32("9999" + cultureInfo.LCID);
				localeCategory.CategoryName = enabledLocale.Code;
				localeCategory.Description = localeCategory.CategoryName;
				localeCategory.HtmlUrl = "http://www.blog-categories.example/" + localeCategory.CategoryId.ToString();
				localeCategory.RssUrl = "http://www.blog-categories.example/" + localeCategory.CategoryId.ToString();
				localeCategory.ParentId = 2000006;
				itemCategories[categoryIndex] = localeCategory;
				categoryIndex++;
			}

			return itemCategories;
		}


		public bool SetItemCategories(string itemId, ItemCategory[] itemCategories, UserInfo userInfo, PortalSettings portalSettings)
		{
			// there isn't a way to passback a list of categories coming back with the item
			return true;
		}

		/// <summary>
		/// Rebuilds the current category selection with the same ids and names that GetCategories
		/// hands out, so the client can tick the matching entries.
		/// </summary>
		public ItemCategory[] GetItemCategories(string itemId, UserInfo userInfo, PortalSettings portalSettings)
		{
			ContentController cc = new ContentController();
			ContentInfo contentInfo = cc.GetContentByID(Convert.ToInt32(itemId));
			ItemCategory category;
			List<ItemCategory> categories = new List<ItemCategory>();


			// now we need to get the module info to determine categories available
			ModuleController modc = new ModuleController();
			Hashtable moduleSettings = modc.GetModuleSettings(contentInfo.ModuleId);

			// is the module hidden for registered users
			if (moduleSettings["PNC_CONTENT_HIDEFORREGISTERED"] != null && moduleSettings["PNC_CONTENT_HIDEFORREGISTERED"].ToString() == "True")
			{
				category = new ItemCategory();
				category.CategoryId = "2000002";
				category.CategoryName = MetaPostServices.GetString("HideContent", "Hide for Registered", LocalizationFilePath, portalSettings.DefaultLanguage);
				categories.Add(category);
			}

			// is the last update by displayed
			if (moduleSettings["PNC_CONTENT_SHOWLASTUPDATED_BY"] != null && moduleSettings["PNC_CONTENT_SHOWLASTUPDATED_BY"].ToString() == "True")
			{
				category = new ItemCategory();
				category.CategoryId = "2000003";
				category.CategoryName = MetaPostServices.GetString("ShowLastUpdatedBy", "Show Last Updated By", LocalizationFilePath, portalSettings.DefaultLanguage);
				categories.Add(category);
			}

			// is the last update at displayed
			if (moduleSettings["PNC_CONTENT_SHOWLASTUPDATED_AT"] != null && moduleSettings["PNC_CONTENT_SHOWLASTUPDATED_AT"].ToString() == "True")
			{
				category = new ItemCategory();
				category.CategoryId = "2000004";
				category.CategoryName = MetaPostServices.GetString("ShowLastUpdatedOn", "Show Last Updated On", LocalizationFilePath, portalSettings.DefaultLanguage);
				categories.Add(category);
			}

			// now we need a role string-- replace the GENERIC role with the actual translated value for GENERICROLE
			// we need this because the MagicContent module stores GENERICROLE as "GENERIC" no matter what our locale is
			string genericRole = MetaPostServices.GetString("GenericRole", "All Visitors", LocalizationFilePath, portalSettings.DefaultLanguage);
			string roleString = contentInfo.Role.Replace("GENERIC", genericRole);

			// Only a role stored exactly as "GENERIC" maps to the all-visitors category.
			if (contentInfo.Role == "GENERIC")
			{
				category = new ItemCategory();
				category.CategoryId = "2000007";
				category.CategoryName = roleString;
				categories.Add(category);
			}

			RoleController roleController = new RoleController();
			ArrayList roles = roleController.GetPortalRoles(portalSettings.PortalId);
			foreach (RoleInfo roleInfo in roles)
			{
				// Matches by exact role name, so a record whose role equals several role names
				// would add each of them.
				if (roleInfo.RoleName == contentInfo.Role)
				{
					category = new ItemCategory();
					category.CategoryId = "1111" + roleInfo.RoleID.ToString();
					category.CategoryName = roleInfo.RoleName;
					categories.Add(category);
				}
			}

			// now we'll add the locale category
			category = new ItemCategory();
			// CreateSpecificCulture throws for a locale string it cannot resolve. The name comes
			// from the culture, so a neutral "en" would show as its specific culture name.
			CultureInfo cultureProvider = CultureInfo.CreateSpecificCulture(contentInfo.Locale);
			category.CategoryId = "9999" + cultureProvider.LCID;
			category.CategoryName = cultureProvider.Name;
			categories.Add(category);

			return categories.ToArray();
		}

		public int NewCategory(string moduleLevelId, NewItemCategory category, UserInfo userInfo, PortalSettings portalSettings)
		{
			throw new MetaPostException("FeatureNotImplemented", "This feature is currently not implemented.");
		}

		#region Helper Methods

		/// <summary>
		/// The parameter is a module id. The loop keeps the last record that is GENERIC and in the
		/// portal's default culture.
		/// </summary>
		private ContentInfo GetContentInfoFromStyleId(int moduleId, PortalSettings portalSettings)
		{
			CultureInfo cultureInfo = GetDefaultCultureInfo(portalSettings);

			ContentController cc = new ContentController();
			ContentInfo contentInfo = new ContentInfo();

			ArrayList contentList = cc.GetContentByModule(moduleId);
			foreach (ContentInfo moduleContent in contentList)
			{
				if (moduleContent.Role == "GENERIC" && moduleContent.Locale == cultureInfo.Name)
				{
					contentInfo = moduleContent;
				}
			}
			// A fresh ContentInfo is the sentinel: a null Locale means no record matched.
			if (contentInfo.Locale == null)
			{
				throw new MetaPostException("NoPostAvailable", "This module has no content for all visitors in the portal's language to detect the style with.");
			}

			return contentInfo;
		}

		private CultureInfo GetDefaultCultureInfo(PortalSettings portalSettings)
		{
			// A neutral language resolves to a specific culture, such as "en" to a region-specific
			// "en-XX" name, which is then compared to the stored locale.
			CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture(portalSettings.DefaultLanguage);
			return cultureInfo;
		}

		/// <summary>
		/// Calls the FileController to get the ID for a specified file path
		/// </summary>
		/// <param name="strFile">String representing the path for the file or image we'll be patching</param>
		/// <returns></returns>
		private string GetFileIDString(string strFile)
		{
			// Only "%20" is decoded. For example, with HomeDirectory "/Portals/0/",
			// "/Portals/0/images/my%20pic.jpg" becomes "images/my pic.jpg" before the lookup.
			strFile = strFile.Replace("%20", " ");
			if (strFile.StartsWith(_portalSettings.HomeDirectory))
			{
				strFile = strFile.Substring(_portalSettings.HomeDirectory.Length);
			}
			FileController fl = new FileController();
			FileInfo finfo = fl.GetFile(RemoveTrailingSlash(strFile), _portalSettings.PortalId);
			// If the file is not in the portal's file table, the folder store is synchronized and
			// the lookup repeated. Sync errors are swallowed, so a failed sync just leaves finfo
			// null.
			if (finfo == null)
			{
				try
				{
					SynchronizePortalStore(_portalSettings.PortalId, _portalSettings.AdministratorRoleId, _portalSettings.HomeDirectoryMapPath);
					finfo = fl.GetFile(RemoveTrailingSlash(strFile), _portalSettings.PortalId);
				}
				catch 
				{ 
					// sync error.. don't rethrow right now but we probably should
					// target the error and determine a better course of action later
				}
				finfo = fl.GetFile(RemoveTrailingSlash(strFile), _portalSettings.PortalId);
			}
			string retVal;
			if (finfo != null)
			{
				retVal = "[PORTALFILEID=" + finfo.FileId.ToString() + "]";
			}
			else
			{
				// With no match, the home-relative path, not the original src, is what goes back
				// into the img tag.
				retVal = strFile;
			}
			return retVal;
		}


		/// <summary>
		/// Builds an absolute http URL from the current request's host, the home directory, the
		/// file's folder and its name. An unknown id yields an empty string, so the token is
		/// replaced by nothing.
		/// </summary>
		private string GetFilePath(int FileID)
		{
			FileInfo finfo;
			FileController fl = new FileController();
			finfo = fl.GetFileById(FileID, _portalSettings.PortalId);
			if (finfo != null)
			{
				string url = "http://" + HttpContext.Current.Request.Url.Host;
				return url + _portalSettings.HomeDirectory + finfo.Folder + finfo.FileName;
			}
			return string.Empty;

		}

		private string GetModuleTitle(Hashtable moduleSettings, string locale)
		{
			CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture(locale);
			// The title setting is keyed by LCID. For example, "en-US" reads
			// "PNC_CONTENT_MODULETITLE_1033", the key UpdateContentAndTitle writes.
			string title = moduleSettings["PNC_CONTENT_MODULETITLE_" + cultureInfo.LCID.ToString()] as string;
			if (title == null)
			{
				title = string.Empty;
			}
			return title;
		}

		private string GetModuleTitle(int moduleId, string locale)
		{
			ModuleController modc = new ModuleController();
			Hashtable moduleSettings = modc.GetModuleSettings(moduleId);
			return GetModuleTitle(moduleSettings, locale);
		}

		/// <summary>
		/// Every [PORTALFILEID=n] token is replaced through ReplaceFileIds, which needs
		/// _portalSettings to be set.
		/// </summary>
		private string ProcessFileIds(string content)
		{
			string regexImageToken = "\\[PORTALFILEID=(?<fileid>\\d+)\\]";
			RegexOptions options = RegexOptions.IgnoreCase | RegexOptions.Singleline;
			content = Regex.Replace(content, regexImageToken, new MatchEvaluator(this.ReplaceFileIds), options);
			return content;
		}

		private string RemoveTrailingSlash(string strFilePath)
		{
			// Strips only a single leading slash; this matches the home-relative form that the
			// file lookups are given.
			if (strFilePath.IndexOf("/") == 0)
			{
				return strFilePath.Substring(1);
			}
			return strFilePath;
		}

		private string ReplaceFileIds(Match match)
		{
			// The group holds only digits by the pattern, but a very long digit run would overflow
			// Convert.ToInt32.
			int fileId = Convert.ToInt32(match.Groups["fileid"].Value);
			return GetFilePath(fileId);
		}

		private string ReplaceImageTokens(Match match)
		{
			string retVal, src, firstPart, thirdPart;
			src= match.Groups["src"].Value;
			firstPart = match.Groups["firstpart"].Value;
			thirdPart = match.Groups["thirdpart"].Value;
			// Only the src value changes; the text of the tag before and after it is kept as
			// matched.
			retVal = firstPart + GetFileIDString(src) + thirdPart;
			return retVal;
		}

		/// <summary>
		/// Retrieves the install URL and stores it temporarily
		/// </summary>
		/// <param name="contentInfo"></param>
		/// <param name="moduleController"></param>
		private void SetTempInstallUrl(ContentInfo contentInfo, ModuleController moduleController)
		{
			// The language marker for the record's locale is kept while any other language marker
			// is removed. With friendly URLs, ".../language/en-US/..." is hidden behind a
			// placeholder first; otherwise "&language=en-US" is. If neither form appears, the else
			// branch still sets the query form as the text to restore.
			ModuleInfo modInfo = moduleController.GetModule(contentInfo.ModuleId, Null.NullInteger, false);
			int tabId = modInfo.TabID;
			string anchor = string.Empty;

			// mark out our current language information
			string[] parameters = new string[] { "language=" + contentInfo.Locale };
			string url = Globals.NavigateURL(tabId, anchor, parameters);
			string searchString, searchLanguagePath;
			int startingLength = url.Length;
			url = url.Replace("language/" + contentInfo.Locale + "/", "_loc_to_use_");

			// replace what we removed
			if (url.Length != startingLength)
			{
				searchLanguagePath = "language/" + contentInfo.Locale + "/";
			}
			else
			{
				url = url.Replace("&language=" + contentInfo.Locale, "_loc_to_use_");
				searchLanguagePath = "&language=" + contentInfo.Locale;
			}

			// Removes any remaining language path segment or query parameter; the placeholder
			// shields the current locale from this pass.
			url = Regex.Replace(url, @"((language/[^/]+?/)|(&language=[^$|&]+))", string.Empty, RegexOptions.Singleline | RegexOptions.IgnoreCase);
			url = url.Replace("_loc_to_use_", searchLanguagePath);

			MetaPostServices.SetTempInstallUrl(ProviderKey, url);
		}

		/// <summary>
		/// Creates and immediately deletes a subfolder under the given home directory path;
		/// CreateDirectory throws if the folder cannot be created. It then synchronizes the
		/// portal's file table with the disk.
		/// </summary>
		public void SynchronizePortalStore(int PortalId, int AdministratorRoleId, string HomeDirectory)
		{
			string tempDirPath = HomeDirectory + "\\diurhhgftgtahfgtrgfd";
			Directory.CreateDirectory(tempDirPath);
			if (Directory.Exists(tempDirPath))
			{
				Directory.Delete(tempDirPath);
			}
			FileSystemUtils.Synchronize(PortalId, AdministratorRoleId, HomeDirectory);
		}

		/// <summary>
		/// Two separate writes: the content record with the body exactly as passed, then the title
		/// as a module setting keyed by the record's locale LCID.
		/// </summary>
		private void UpdateContentAndTitle(ContentInfo contentInfo, string title, string content, ref PortalSettings portalSettings)
		{
			CultureInfo cultureInfo = CultureInfo.CreateSpecificCulture(contentInfo.Locale);

			contentInfo.Content = content;
			ContentController cc = new ContentController();
			cc.UpdateContent(contentInfo);

			ModuleController modc = new ModuleController();
			modc.UpdateModuleSetting(contentInfo.ModuleId, "PNC_CONTENT_MODULETITLE_" + Convert.ToString(cultureInfo.LCID), title);

		}

		/// <summary>
		/// Category names from the client are compared with the localized names in the portal's
		/// default language. Null categories or no match leave all three flags false, and all three
		/// settings are always written as "True" or "False".
		/// </summary>
		private void UpdateModuleSettingsPassedThroughCategories(string[] categories, int moduleId, PortalSettings portalSettings)
		{
			ModuleController modc = new ModuleController();

			bool hide = false;
			bool lastUpdatedBy = false;
			bool lastUpdatedAt = false;

			if (categories != null)
			{
				foreach (string categoryFromItem in categories)
				{
					if (categoryFromItem == MetaPostServices.GetString("HideContent", "Hide for Registered", LocalizationFilePath, portalSettings.DefaultLanguage))
					{
						hide = true;
					}
					if (categoryFromItem == MetaPostServices.GetString("ShowLastUpdatedBy", "Show Last Updated By", LocalizationFilePath, portalSettings.DefaultLanguage))
					{
						lastUpdatedBy = true;
					}
					if (categoryFromItem == MetaPostServices.GetString("ShowLastUpdatedOn", "Show Last Updated On", LocalizationFilePath, portalSettings.DefaultLanguage))
					{
						lastUpdatedAt = true;
					}
				}
			}
			modc.UpdateModuleSetting(moduleId, "PNC_CONTENT_HIDEFORREGISTERED", hide.ToString());
			modc.UpdateModuleSetting(moduleId, "PNC_CONTENT_SHOWLASTUPDATED_BY", lastUpdatedBy.ToString());
			modc.UpdateModuleSetting(moduleId, "PNC_CONTENT_SHOWLASTUPDATED_AT", lastUpdatedAt.ToString());
		}

		#endregion

		#endregion
	}
}
