/*
 * Tests the content provider over pnc_Content rows, each keyed by module, locale and role,
 * together with module settings stored under the PNC_CONTENT_ prefix. The constructor adds one
 * module editable by Editors, two en-US rows (GENERIC with HTML-encoded markup, and Registered
 * Users) and a module title. Helpers read settings and stored content back, decoding the stored
 * HTML so that assertions compare plain markup. Edit always uses account "0", the portal. The
 * tests cover listing, categories built from settings, role and locale, picture URLs turned into
 * file tokens and back, style-detection posts undone on delete, and authorization.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Web;

using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Users;
using Xunit;

namespace DordeTra.Tests
{
	public class MagicContentProviderTests
	{
		private Site site = new Site("stubs/MagicContent/MagicContent.SqlDataProvider");
		private metaPostMagicContentProvider provider = new metaPostMagicContentProvider();
		private UserInfo editor;
		private int moduleId;
		/// <summary>
		/// ItemIDs of the two seeded rows, kept as text because the provider takes item ids as
		/// strings.
		/// </summary>
		private string generic, registered;

		public MagicContentProviderTests()
		{
			editor = site.AddUser("editor", "Editors");
			moduleId = MetaPostServices.GetModuleIdByTabModuleId(site.AddModule("pnc: Content", 1, "Magic", "Editors"));
			generic = AddContent("en-US", "GENERIC", "&lt;p&gt;Hello&lt;/p&gt;");
			registered = AddContent("en-US", "Registered Users", "members");
			// The title is stored per language under a numeric suffix; en-US rows use 1033 here,
			// and the French test below shows fr-FR using 1036.
			Setting("MODULETITLE_1033", "Welcome");
		}

		private string AddContent(string locale, string role, string content)
		{
			site.Sql("INSERT INTO pnc_Content (ModuleID, Locale, Role, Content, CreatedDate) VALUES (@p0, @p1, @p2, @p3, '2026-01-02 00:00:00')", moduleId, locale, role, content);
			// MAX(ItemID) yields the row just inserted, because rows are added one at a time.
			return site.Sql("SELECT MAX(ItemID) FROM pnc_Content").ToString();
		}

		private void Setting(string name, string value)
		{
			new ModuleController().UpdateModuleSetting(moduleId, "PNC_CONTENT_" + name, value);
		}

		private string Setting(string name)
		{
			return (string)new ModuleController().GetModuleSettings(moduleId)["PNC_CONTENT_" + name];
		}

		private string StoredContent(string id)
		{
			// Stored content is HTML-encoded, as the seeded "&lt;p&gt;" shows, so decoding lets
			// tests compare markup directly.
			return HttpUtility.HtmlDecode((string)site.Sql("SELECT Content FROM pnc_Content WHERE ItemID = @p0", Convert.ToInt32(id)));
		}

		private Item Edit(string id, string title, string content, params string[] categories)
		{
			Item item = new Item();
			item.ItemId = id;
			item.Title = title;
			item.Content = content;
			item.Categories = categories;
			// Asserting success here makes every caller fail at the edit itself if the provider
			// refuses it.
			Assert.True(provider.EditItem("0", editor, site.PortalSettings, item));
			return item;
		}

		[Fact]
		public void ListsThePortalAsTheOneAccount()
		{
			// The single account is named from the portal name and the module type.
			Assert.Equal("My Website - pnc: Content", Assert.Single(provider.GetModulesForUser(editor, site.PortalSettings, provider.ProviderKey)).ModuleName);
		}

		[Fact]
		public void ListsRecentContentByLocaleRoleAndTitleAndRefusesAUserWithoutModules()
		{
			Item[] items = provider.GetRecentItems("0", editor, site.PortalSettings, 10, RecentItemsRequestType.PostsOnly, provider.ProviderKey);
			// Each title is built as locale, role and module title; the GENERIC role is shown as
			// All Visitors.
			Assert.Equal(new[] { "en-US - All Visitors - Welcome", "en-US - Registered Users - Welcome" }, items.Select(i => i.Title));
			// A user in no role that can edit the module gets NoModulesForUser instead of an empty
			// list.
			MetaPostException none = Assert.Throws<MetaPostException>(() => provider.GetRecentItems("0", site.AddUser("reader"), site.PortalSettings, 10, RecentItemsRequestType.PostsOnly, provider.ProviderKey));
			Assert.Equal("NoModulesForUser", none.Code);
		}

		[Fact]
		public void OpensContentWithItsSettingsRoleAndLocaleAndFullPictureUrls()
		{
			Setting("HIDEFORREGISTERED", "True");
			Setting("SHOWLASTUPDATED_AT", "True");
			// This Files row is the file that the token [PORTALFILEID=1] below refers to.
			site.Sql("INSERT INTO Files (PortalId, Folder, FileName) VALUES (0, 'Images/', 'cat.png')");
			site.Sql("UPDATE pnc_Content SET Content = '&lt;img src=&quot;[PORTALFILEID=1]&quot;&gt;' WHERE ItemID = @p0", Convert.ToInt32(generic));
			// The request host decides the host in the opened URL; the expected URL carries no
			// port, although the request used 8080.
			HttpContext.Current = new HttpContext(new HttpRequest("", "http://example.org:8080/x", ""), new HttpResponse(TextWriter.Null));

			Item item = provider.GetItem(generic, editor, site.PortalSettings, ItemType.Post);
			// Categories come back as the settings switched on, then the role, then the locale.
			Assert.Equal(new[] { "Hide for Registered", "Show Last Updated On", "All Visitors", "en-US" }, item.Categories);
			Assert.Equal("Welcome", item.Title);
			Assert.Equal("<img src=\"http://example.org/Portals/0/Images/cat.png\">", item.Content);
		}

		[Fact]
		public void EditsContentWithANewPictureAsAFileTokenTheTitleAndTheInstallUrl()
		{
			string folder = Path.Combine(site.PortalSettings.HomeDirectoryMapPath, provider.ImageUploadPath);
			// The picture sits in the pending folder, and the URL sent in the content points at
			// that pending copy.
			Directory.CreateDirectory(folder + MetaPostServices.PendingFolder);
			File.WriteAllText(folder + MetaPostServices.PendingFolder + "cat.png", "picture");
			string url = "http://localhost" + site.PortalSettings.HomeDirectory + provider.ImageUploadPath + MetaPostServices.PendingFolder + "cat.png";

			Edit(generic, "Hello", "<p><img src=\"" + url + "\" /></p>");

			object fileId = site.Sql("SELECT FileId FROM Files WHERE Folder = @p0 AND FileName = 'cat.png'", provider.ImageUploadPath);
			// After the edit the URL is stored as a token naming the new Files row, and the
			// picture is found moved out of the pending folder.
			Assert.Equal("<p><img src=\"[PORTALFILEID=" + fileId + "]\" /></p>", StoredContent(generic));
			Assert.True(File.Exists(folder + "cat.png"));
			Assert.Equal("Hello", Setting("MODULETITLE_1033"));
			// The edit also records an install URL that names the module's tab and the content's
			// language.
			Assert.Equal("/Default.aspx?tabid=1&language=en-US", MetaPostServices.GetTempInstallUrl(provider.ProviderKey));
		}

		[Fact]
		public void AStyleDetectionPostIsWrittenAndItsDeleteRestoresTheContent()
		{
			Item item = new Item();
			item.StyleDetectionPost = true;
			item.StyleId = moduleId.ToString();
			item.Title = "Style";
			item.Content = "<p>style</p>";
			// NewItem returns the GENERIC row of the module named by StyleId, then overwrites its
			// content and title.
			Assert.Equal(generic, provider.NewItem("0", editor, site.PortalSettings, item));
			Assert.Equal("<p>style</p>", StoredContent(generic));
			Assert.Equal("Style", Setting("MODULETITLE_1033"));

			// Deleting the style post puts back the content and title that were there before it.
			Assert.True(provider.DeleteItem(generic, editor, site.PortalSettings, ItemType.Post));
			Assert.Equal("<p>Hello</p>", StoredContent(generic));
			Assert.Equal("Welcome", Setting("MODULETITLE_1033"));
		}

		[Fact]
		public void OnlyAUserWhoMayEditTheModuleWritesItsContent()
		{
			UserInfo reader = site.AddUser("reader");
			Item item = new Item();
			item.ItemId = generic;
			item.StyleDetectionPost = true;
			item.StyleId = moduleId.ToString();
			item.Title = "Style";
			item.Content = "<p>style</p>";
			Assert.Equal("NotAuthorized", Assert.Throws<MetaPostException>(() => provider.EditItem("0", reader, site.PortalSettings, item)).Code);
			Assert.Equal("NotAuthorized", Assert.Throws<MetaPostException>(() => provider.NewItem("0", reader, site.PortalSettings, item)).Code);
			// Both refusals leave the stored content untouched.
			Assert.Equal("<p>Hello</p>", StoredContent(generic));

			// With a style post of its own kept, the editor's delete of another module's content.
			int other = MetaPostServices.GetModuleIdByTabModuleId(site.AddModule("pnc: Content", 1, "Other", "Writers"));
			site.Sql("INSERT INTO pnc_Content (ModuleID, Locale, Role, Content) VALUES (@p0, 'en-US', 'GENERIC', 'theirs')", other);
			string theirs = site.Sql("SELECT MAX(ItemID) FROM pnc_Content").ToString();
			// A style post is created first, so the delete below is tried while one is pending,
			// and the other module's content still stays intact.
			provider.NewItem("0", editor, site.PortalSettings, item);
			Assert.Equal("NotAuthorized", Assert.Throws<MetaPostException>(() => provider.DeleteItem(theirs, editor, site.PortalSettings, ItemType.Post)).Code);
			Assert.Equal("theirs", StoredContent(theirs));
		}

		[Fact]
		public void RefusesAPlainNewItemAndAPlainDelete()
		{
			// Without StyleDetectionPost, NewItem throws AddNotImplemented; DeleteItem throws
			// DeleteNotImplemented even for the admin user.
			Assert.Equal("AddNotImplemented", Assert.Throws<MetaPostException>(() => provider.NewItem("0", editor, site.PortalSettings, new Item())).Code);
			UserInfo admin = site.User("admin");
			Assert.Equal("DeleteNotImplemented", Assert.Throws<MetaPostException>(() => provider.DeleteItem(generic, admin, site.PortalSettings, ItemType.Post)).Code);
		}

		[Fact]
		public void ListsTheCategoriesAndThoseOfAContentItem()
		{
			// The list holds the headings Module Settings, Roles and Locales, each followed by its
			// entries; the roles include All Visitors next to the portal roles.
			Assert.Equal(new[] { "Module Settings", "Hide for Registered", "Show Last Updated By", "Show Last Updated On", "Roles", "All Visitors", "Locales", "Administrators", "Editors", "Registered Users", "en-US" },
				provider.GetCategories("0", editor, site.PortalSettings).Select(c => c.CategoryName));
			Setting("SHOWLASTUPDATED_BY", "True");
			// An item's categories list only the settings switched on, its role and its locale,
			// without the headings.
			Assert.Equal(new[] { "Show Last Updated By", "Registered Users", "en-US" }, provider.GetItemCategories(registered, editor, site.PortalSettings).Select(c => c.CategoryName));
			// The same categories are checked here by their ids instead of their names.
			Assert.Equal(new[] { "2000003", "2000007", "99991033" }, provider.GetItemCategories(generic, editor, site.PortalSettings).Select(c => c.CategoryId));
		}

		[Fact]
		public void PictureTokensSurviveOpeningAndSavingBack()
		{
			Directory.CreateDirectory(Path.Combine(site.PortalSettings.HomeDirectoryMapPath, "Images"));
			File.WriteAllText(Path.Combine(site.PortalSettings.HomeDirectoryMapPath, "Images/a b.png"), "picture");
			// The path has an encoded space; it is matched to the file "a b.png" and stored as the
			// token of that file.
			Edit(generic, "Welcome", "<img src=\"/Portals/0/Images/a%20b.png\">");
			string stored = StoredContent(generic);
			Assert.Equal("<img src=\"[PORTALFILEID=1]\">", stored);

			Item opened = provider.GetItem(generic, editor, site.PortalSettings, ItemType.Post);
			// Opening turns the token into a full URL on the request host, with the space decoded.
			Assert.Equal("<img src=\"http://localhost/Portals/0/Images/a b.png\">", opened.Content);
			Edit(generic, opened.Title, opened.Content);
			// Saving the opened content again gives the same token, so a round trip leaves the
			// stored text unchanged.
			Assert.Equal(stored, StoredContent(generic));
		}

		[Fact]
		public void EachSettingIsOnExactlyWhenItsCategoryIsSent()
		{
			Setting("HIDEFORREGISTERED", "True");
			Setting("SHOWLASTUPDATED_BY", "True");
			// Categories match settings regardless of case, and the Roles heading is ignored;
			// settings left unnamed are turned off, so HIDEFORREGISTERED goes from True to False.
			Edit(generic, "Welcome", "x", "Show Last Updated On", "Roles", "show last updated by");
			Assert.Equal(new[] { "False", "False", "True" }, new[] { Setting("HIDEFORREGISTERED"), Setting("SHOWLASTUPDATED_BY"), Setting("SHOWLASTUPDATED_AT") });
			// A single null argument passes a null categories array, and every setting then goes
			// to False.
			Edit(generic, "Welcome", "x", null);
			Assert.Equal("False", Setting("SHOWLASTUPDATED_AT"));
		}

		[Fact]
		public void TheInstallUrlNamesTheContentsLanguageInsteadOfThePages()
		{
			site.Sql("INSERT INTO Languages (CultureCode, CultureName) VALUES ('fr-FR', 'Français')");
			string french = AddContent("fr-FR", "GENERIC", "bonjour");
			CultureInfo culture = Thread.CurrentThread.CurrentCulture;
			// The thread culture is set to en-US and restored in finally, so the outcome cannot
			// come from it and later tests keep their own culture.
			Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
			try
			{
				Edit(french, "Bienvenue", "salut");
			}
			finally
			{
				Thread.CurrentThread.CurrentCulture = culture;
			}
			// The install URL and the title setting follow the content row's locale, fr-FR, while
			// the en-US title stays as it was.
			Assert.Equal("/Default.aspx?tabid=1&language=fr-FR", MetaPostServices.GetTempInstallUrl(provider.ProviderKey));
			Assert.Equal("Bienvenue", Setting("MODULETITLE_1036"));
			Assert.Equal("Welcome", Setting("MODULETITLE_1033"));
		}
	}
}
