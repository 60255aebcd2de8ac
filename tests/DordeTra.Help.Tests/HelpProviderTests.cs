/*
 * Exercises the Help provider against a site built from two SQL scripts. The constructor adds an
 * editor in the Editors role, a second tab holding its own Category module, a Help module and a
 * Category module on tab 1, and categories with differing visibility. Tests publish tutorials
 * through Post, which names categories by name, and read them back through the provider's item and
 * category calls. xUnit builds a new instance, and with it a new Site, for each test. One test
 * sets HttpContext.Current so that a cmid query value steers the category lookup.
 */
using System;
using System.IO;
using System.Web;

using DotNetNuke.Entities.Users;
using Xunit;

namespace DordeTra.Tests
{
    public class HelpProviderTests
    {
        private Site site = new Site("stubs/Help/Help.SqlDataProvider", "DordeTra.Help/sql/itcmetapost_Help.SqlDataProvider");
        private metaPostHelpProvider provider = new metaPostHelpProvider();
        private UserInfo editor;
        /// <summary>
        /// Tab module id of the Help module as text, passed to the provider as the module-level id;
        /// ListsTheUsersHelpModules shows it equals the listed ModuleLevelId.
        /// </summary>
        private string help;
        /// <summary>
        /// Module id of the Category module on tab 2, whose only category is Elsewhere; used as the
        /// cmid query value.
        /// </summary>
        private int otherCategoryModule;

        public HelpProviderTests()
        {
            editor = site.AddUser("editor", "Editors");
            // A separate tab gives the second Category module a page of its own, apart from the
            // Help module on tab 1.
            site.Sql("INSERT INTO Tabs VALUES (2, 0, 'Other', '//Other', -1, 0)");
            // AddModule yields a tab module id, but Help_Categories rows are keyed by ModuleID,
            // hence the conversion.
            otherCategoryModule = MetaPostServices.GetModuleIdByTabModuleId(site.AddModule("Category", 2, "Other topics", "Editors"));
            help = site.AddModule("Help", 1, "Tutorials", "Editors").ToString();
            int categoryModule = MetaPostServices.GetModuleIdByTabModuleId(site.AddModule("Category", 1, "Topics", "Editors"));
            Category(categoryModule, "Setup", 1);
            // Visible 0 marks a category the provider must leave out; GetCategories expects only
            // Setup and Usage.
            Category(categoryModule, "Hidden", 0);
            Category(categoryModule, "Usage", 1);
            Category(otherCategoryModule, "Elsewhere", 1);
        }

        private void Category(int moduleId, string name, int visible)
        {
            // The description is the name plus " topics" through SQL string concatenation, so
            // Setup gets "Setup topics" as asserted below.
            site.Sql("INSERT INTO Help_Categories (ModuleID, Name, Description, Visible) VALUES (@p0, @p1, @p1 || ' topics', @p2)", moduleId, name, visible);
        }

        /// <summary>
        /// Wraps the title in a paragraph as the content and returns the id that NewItem assigns.
        /// </summary>
        private string Post(string title, params string[] categories)
        {
            Item item = new Item();
            item.Title = title;
            item.Content = "<p>" + title + "</p>";
            item.Categories = categories;
            return provider.NewItem(help, editor, site.PortalSettings, item);
        }

        private string[] CategoryNames(string itemId)
        {
            return Array.ConvertAll(provider.GetItemCategories(itemId, editor, site.PortalSettings), c => c.CategoryName);
        }

        [Fact]
        public void ListsTheUsersHelpModules()
        {
            ModuleInfoStruct[] modules = provider.GetModulesForUser(editor, site.PortalSettings, provider.ProviderKey);
            Assert.Equal(help, Assert.Single(modules).ModuleLevelId);
            Assert.Equal("Tutorials (/Home)", modules[0].ModuleName);
        }

        [Fact]
        public void RecentTutorialsAndAnEmptyModuleIsAnError()
        {
            // With no tutorial in the module, asking for recent items throws RecentPostsError
            // instead of returning an empty array.
            Assert.Equal("RecentPostsError", Assert.Throws<MetaPostException>(() => provider.GetRecentItems(help, editor, site.PortalSettings, 5, RecentItemsRequestType.PostsOnly, provider.ProviderKey)).Code);
            Post("one", "Setup");
            Post("two", "Setup");
            // A count of 1 keeps only the newest, so "two" is returned and "one" is not.
            Item[] items = provider.GetRecentItems(help, editor, site.PortalSettings, 1, RecentItemsRequestType.PostsOnly, provider.ProviderKey);
            Assert.Equal("two", Assert.Single(items).Title);
        }

        [Fact]
        public void NewTutorialIsFiledUnderTheCategoriesNamedAndOpensWithThem()
        {
            // The unknown category is dropped, and the categories come back as Setup then Usage,
            // not in the order sent.
            string id = Post("Install", "Usage", "Setup", "Unknown");
            Item item = provider.GetItem(id, editor, site.PortalSettings, ItemType.Post);
            Assert.Equal("Install", item.Title);
            Assert.Equal("<p>Install</p>", item.Content);
            // With no extended content, the summary repeats the content.
            Assert.Equal("<p>Install</p>", item.Summary);
            Assert.Equal(new[] { "Setup", "Usage" }, item.Categories);
        }

        [Fact]
        public void ATutorialNeedsACategoryUnlessItIsAStyleDetectionPost()
        {
            Assert.Equal("NoCategorySelected", Assert.Throws<MetaPostException>(() => Post("None")).Code);
            // The refused post leaves no row behind; site.Sql returns null when the query finds
            // nothing.
            Assert.Null(site.Sql("SELECT TutorialID FROM Help_Tutorials"));
            Item item = new Item();
            item.Title = "Style";
            item.Content = "x";
            item.StyleDetectionPost = true;
            // A style-detection post that names no category is filed under Setup, the first
            // visible category seeded.
            Assert.Equal(new[] { "Setup" }, CategoryNames(provider.NewItem(help, editor, site.PortalSettings, item)));
        }

        [Fact]
        public void EditsATutorial()
        {
            Item item = new Item();
            item.ItemId = Post("Draft", "Setup");
            item.Title = "Final";
            item.Content = "short";
            item.ExtendedContent = "long";
            item.Categories = new[] { "Usage" };
            // With extended content present, it becomes the stored body and Content becomes the
            // summary, as the next asserts read back.
            Assert.True(provider.EditItem(help, editor, site.PortalSettings, item));
            Item read = provider.GetItem((string)item.ItemId, editor, site.PortalSettings, ItemType.Post);
            Assert.Equal("Final", read.Title);
            Assert.Equal("long", read.Content);
            Assert.Equal("short", read.Summary);
            Assert.Equal(new[] { "Usage" }, read.Categories);
        }

        [Fact]
        public void DeletesATutorialAndItsCategoryLinks()
        {
            string id = Post("Gone", "Setup", "Usage");
            Assert.True(provider.DeleteItem(id, editor, site.PortalSettings, ItemType.Post));
            // COUNT(*) comes back as a long, so the expected zero is 0L.
            Assert.Equal(0L, site.Sql("SELECT COUNT(*) FROM Help_Tutorials"));
            Assert.Equal(0L, site.Sql("SELECT COUNT(*) FROM Help_TutorialCategories"));
        }

        [Fact]
        public void CategoriesComeFromTheCategoryModuleOnThePageOrTheOneNamedByCmid()
        {
            ItemCategoryInfo[] categories = provider.GetCategories(help, editor, site.PortalSettings);
            Assert.Equal(new[] { "Setup", "Usage" }, Array.ConvertAll(categories, c => c.CategoryName));
            Assert.Equal("Setup topics", categories[0].Description);

            string query = "cmid=" + otherCategoryModule;
            // A request whose query holds cmid makes GetCategories read that Category module
            // instead of the one on the Help module's page.
            HttpContext.Current = new HttpContext(new HttpRequest("", "http://localhost/Default.aspx?" + query, query), new HttpResponse(TextWriter.Null));
            Assert.Equal("Elsewhere", Assert.Single(provider.GetCategories(help, editor, site.PortalSettings)).CategoryName);
        }

        [Fact]
        public void SetItemCategoriesAddsTheNewAndRemovesTheDropped()
        {
            string id = Post("Move", "Setup");
            ItemCategory usage = new ItemCategory();
            usage.CategoryId = site.Sql("SELECT CategoryID FROM Help_Categories WHERE Name = 'Usage'").ToString();
            // The list replaces the item's links: Usage is added and Setup, not in the list, is
            // removed.
            Assert.True(provider.SetItemCategories(id, new[] { usage }, editor, site.PortalSettings));
            Assert.Equal(new[] { "Usage" }, CategoryNames(id));
        }
    }
}
