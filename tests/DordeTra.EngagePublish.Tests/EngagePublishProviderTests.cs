/*
 * Tests the Engage: Publish article provider against a database built from a stub SQL script.
 * xUnit makes a new instance for each test, so every test starts from the same seed: host role
 * settings, an author in Authors, one module on tab 1 titled Articles, and two categories with
 * Sport under News. Helpers post items through the provider and read the current version row back
 * with direct SQL. Assertions can therefore check both what the provider answers and what it
 * stored.
 */
using System;
using System.Linq;

using DotNetNuke.Entities.Users;
using Xunit;

namespace DordeTra.Tests
{
    public class EngagePublishProviderTests
    {
        private Site site = new Site("stubs/EngagePublish/EngagePublish.SqlDataProvider");
        private metaPostEngageNewsArticleProvider provider = new metaPostEngageNewsArticleProvider();
        private UserInfo author;
        /// <summary>
        /// Kept as a string because every provider call takes the module level id as text.
        /// </summary>
        private string moduleLevelId;
        /// <summary>
        /// Item ids of the two categories, compared against the category and parent ids the
        /// provider returns.
        /// </summary>
        private int news, sport;

        public EngagePublishProviderTests()
        {
            // The author role setting names two roles separated by a semicolon. The author is only
            // in the second, Authors, and is still listed in the first test. Chiefs, the admin
            // role, is what lets a user see versions with status 4 in the last test.
            site.Sql("INSERT INTO HostSettings VALUES ('PublishAuthorRole0', 'Writers;Authors'), ('PublishAdminRole0', 'Chiefs')");
            author = site.AddUser("author", "Authors");
            moduleLevelId = site.AddModule("Engage: Publish", 1, "Articles").ToString();
            // News is stored under parent item 5, but GetCategories lists it under 2000004 (see
            // the settings test). Sport's parent is the News item id.
            news = AddCategory("News", 5, 36);
            sport = AddCategory("Sport", news, 28);
        }

        /// <summary>
        /// A category of portal 0 under its parent, as the module's own pages make one.
        /// </summary>
        private int AddCategory(string name, int parentItemId, int relationshipTypeId)
        {
            site.Sql("INSERT INTO Publish_Item (ItemTypeId, PortalID) VALUES (2, 0)");
            // The version row attaches to MAX(ItemId), the item inserted just before. Categories
            // must therefore be added one at a time, with nothing else inserting items in between.
            site.Sql("INSERT INTO Publish_ItemVersion (ItemId, IsCurrentVersion, Name) SELECT MAX(ItemId), 1, @p0 FROM Publish_Item", name);
            // ORDER BY ItemVersionId DESC LIMIT 1 picks the version row just made, so the
            // relationship links that version to the given parent.
            site.Sql("INSERT INTO Publish_ItemRelationship (ChildItemId, ChildItemVersionId, ParentItemId, RelationshipTypeId) "
                + "SELECT ItemId, ItemVersionId, @p0, @p1 FROM Publish_ItemVersion ORDER BY ItemVersionId DESC LIMIT 1", parentItemId, relationshipTypeId);
            // Returns the new category's item id by the same MAX rule, for example News before
            // Sport exists.
            return Convert.ToInt32(site.Sql("SELECT MAX(ItemId) FROM Publish_Item"));
        }

        /// <summary>
        /// Content and ExtendedContent both come from the title. ExtendedContent carries an encoded
        /// ampersand, which GetItem hands back decoded. Publish is on by default, so drafts must
        /// clear it.
        /// </summary>
        private Item NewItem(string title, params string[] categories)
        {
            Item item = new Item();
            item.Title = title;
            item.Content = "<p>About " + title + "</p>";
            item.ExtendedContent = "<p>" + title + " &amp; more</p>";
            item.Categories = categories;
            item.Publish = true;
            return item;
        }

        private string Post(string title, params string[] categories)
        {
            // Returns the new item id as text. Callers convert it with Convert.ToInt32 wherever
            // the database needs a number.
            return provider.NewItem(moduleLevelId, author, site.PortalSettings, NewItem(title, categories));
        }

        private object Version(string column, string itemId)
        {
            // The column name is spliced into the SQL text, so only literal names from these tests
            // go in. A NULL column comes back as DBNull.Value, as the expiration test checks.
            return site.Sql("SELECT " + column + " FROM Publish_ItemVersion WHERE IsCurrentVersion = 1 AND ItemId = @p0", Convert.ToInt32(itemId));
        }

        private string[] Titles(UserInfo user, int count)
        {
            // Titles of recent posts only, in the order the provider returns them, capped at
            // count.
            return provider.GetRecentItems(moduleLevelId, user, site.PortalSettings, count, RecentItemsRequestType.PostsOnly, provider.ProviderKey).Select(i => i.Title).ToArray();
        }

        [Fact]
        public void ListsTheModulesToPrivilegedUsersOnly()
        {
            // The module name joins the module title with its page name, giving "Articles (Home)".
            Assert.Equal("Articles (Home)", provider.GetModulesForUser(author, site.PortalSettings, provider.ProviderKey).Single().ModuleName);
            // Host, admin and a holder of the MP_NA_Editor role each see the module, although none
            // of them is in the host settings roles.
            foreach (UserInfo user in new[] { site.User("host"), site.User("admin"), site.AddUser("chief", "MP_NA_Editor") })
            {
                Assert.Equal(moduleLevelId, provider.GetModulesForUser(user, site.PortalSettings, provider.ProviderKey).Single().ModuleLevelId);
            }
            // A user with no role gets an empty list. Once every module is deleted, even the
            // author gets a NoModulesForUser exception instead.
            Assert.Empty(provider.GetModulesForUser(site.AddUser("reader"), site.PortalSettings, provider.ProviderKey));
            site.Sql("UPDATE Modules SET IsDeleted = 1");
            Assert.Equal("NoModulesForUser", Assert.Throws<MetaPostException>(() => provider.GetModulesForUser(author, site.PortalSettings, provider.ProviderKey)).Code);
        }

        [Fact]
        public void RecentArticlesAreTheEnabledCurrentVersionsUpToTheCount()
        {
            // Built separately so its ItemId can be set from Post and then sent to EditItem under
            // a new title.
            Item alpha = NewItem("Alpha", "News");
            alpha.ItemId = Post("Alpha", "News");
            Post("Beta", "News");
            string gamma = Post("Gamma", "News");
            alpha.Title = "Alpha 2";
            provider.EditItem(moduleLevelId, author, site.PortalSettings, alpha);
            // Disabling the Publish_Item row hides Gamma even though its version is current.
            site.Sql("UPDATE Publish_Item SET Disabled = 1 WHERE ItemId = @p0", Convert.ToInt32(gamma));

            // The edit leaves one current version for Alpha, listed as "Alpha 2" ahead of Beta. A
            // count of 1 keeps only that first entry.
            Assert.Equal(new[] { "Alpha 2", "Beta" }, Titles(author, 10));
            Assert.Equal(new[] { "Alpha 2" }, Titles(author, 1));
        }

        [Fact]
        public void OpensAnArticle()
        {
            // Sent as Sport, News but read back as News, Sport, so the order does not follow the
            // input.
            string id = Post("Opening", "Sport", "News");
            Item read = provider.GetItem(id, author, site.PortalSettings, ItemType.Post);
            Assert.Equal("Opening", read.Title);
            Assert.Equal("<p>About Opening</p>", read.Content);
            Assert.Equal("<p>Opening & more</p>", read.ExtendedContent);
            Assert.Equal(new[] { "News", "Sport" }, read.Categories);
            // The permalink is the page of tab 1, with no item id.
            Assert.Equal("/Default.aspx?tabid=1", read.Permalink);
        }

        [Fact]
        public void NewArticlesNeedACategoryAndTakeTheirsByNameTheFirstPrimary()
        {
            // An item with no category at all is refused before anything is stored.
            Assert.Equal("NoCategorySelected", Assert.Throws<MetaPostException>(() => Post("None")).Code);
            Item draft = NewItem("Draft", "Sport", "Nowhere", "News");
            draft.Publish = false;
            string id = provider.NewItem(moduleLevelId, author, site.PortalSettings, draft);

            // An unpublished item's current version gets approval status 1, and a published one
            // gets 3.
            Assert.Equal(1, Version("ApprovalStatusId", id));
            Assert.Equal(3, Version("ApprovalStatusId", Post("Out", "News")));
            ItemCategory[] categories = provider.GetItemCategories(id, author, site.PortalSettings);
            // The unknown name "Nowhere" is dropped. News comes back first and primary, Sport not
            // primary.
            Assert.Equal(new[] { "News:True", "Sport:False" }, categories.Select(c => c.CategoryName + ":" + c.IsPrimary));
            Assert.Equal(news.ToString(), categories[0].CategoryId);
        }

        [Fact]
        public void AStyleDetectionPostKeepsItsPageAsTheInstallUrl()
        {
            Item style = NewItem("Style", "News");
            style.StyleDetectionPost = true;
            string id = provider.NewItem(moduleLevelId, author, site.PortalSettings, style);
            // A style detection post records its page plus its own item id as the temporary
            // install URL.
            Assert.Equal("/Default.aspx?tabid=1&itemid=" + id, MetaPostServices.GetTempInstallUrl(provider.ProviderKey));
            // Read back, its ExtendedContent holds what was sent as Content, not the extended
            // text.
            Assert.Equal("<p>About Style</p>", provider.GetItem(id, author, site.PortalSettings, ItemType.Post).ExtendedContent);

            Item uncategorized = NewItem("Style");
            uncategorized.StyleDetectionPost = true;
            id = provider.NewItem(moduleLevelId, author, site.PortalSettings, uncategorized);
            // A style detection post with no categories is still accepted and is filed under News.
            Assert.Equal("News", provider.GetItemCategories(id, author, site.PortalSettings).Single().CategoryName);
        }

        [Fact]
        public void EditsAnArticle()
        {
            Item item = NewItem("Changed", "Sport");
            item.ItemId = Post("Old", "News");
            Assert.True(provider.EditItem(moduleLevelId, author, site.PortalSettings, item));
            Item read = provider.GetItem((string)item.ItemId, author, site.PortalSettings, ItemType.Post);
            Assert.Equal("Changed", read.Title);
            // Editing replaces the categories: News is gone and only Sport remains.
            Assert.Equal(new[] { "Sport" }, read.Categories);
        }

        [Fact]
        public void DeletesAnArticle()
        {
            string id = Post("Gone", "News");
            Assert.True(provider.DeleteItem(id, author, site.PortalSettings, ItemType.Post));
            // After deletion the item is unknown to GetItem, which throws NoPostAvailable.
            Assert.Equal("NoPostAvailable", Assert.Throws<MetaPostException>(() => provider.GetItem(id, author, site.PortalSettings, ItemType.Post)).Code);
        }

        [Fact]
        public void ListsTheSettingsEntriesThenThePortalsCategories()
        {
            ItemCategoryInfo[] categories = provider.GetCategories(moduleLevelId, author, site.PortalSettings);
            // Two settings entries come first, 2000005 under 2000001. Then comes the 2000004 root,
            // with News under it and Sport under News.
            Assert.Equal(new[] { "2000001 Settings 0", "2000005 Date as Expiration 2000001", "2000004 Categories 0", news + " News 2000004", sport + " Sport " + news },
                categories.Select(c => c.CategoryId + " " + c.CategoryName + " " + c.ParentId));
        }

        [Fact]
        public void SettingCategoriesAddsTheMissingOnesAndKeepsTheOthers()
        {
            string id = Post("Mixed", "News");
            ItemCategory add = new ItemCategory();
            add.CategoryId = sport.ToString();
            // The request names only Sport, yet News stays: missing categories are added and
            // others are not removed.
            Assert.True(provider.SetItemCategories(id, new[] { add }, author, site.PortalSettings));
            Assert.Equal(new[] { "News", "Sport" }, provider.GetItemCategories(id, author, site.PortalSettings).Select(c => c.CategoryName));
        }

        [Fact]
        public void TheLinkedAiImageBecomesTheFeaturedImageShownInFront()
        {
            Item item = NewItem("Pictured", "News");
            // The anchor wraps an image with alt "ai". A second image stands alone.
            item.Content = "<p>Hi</p><a href=\"http://img/big.jpg\"><img src=\"http://img/small.jpg\" alt=\"ai\" /></a><img src=\"http://img/other.png\" />";
            string id = provider.NewItem(moduleLevelId, author, site.PortalSettings, item);
            // The anchor's href, not the inner image's src, becomes the version's Thumbnail.
            Assert.Equal("http://img/big.jpg", Version("Thumbnail", id));
            // On reading, an image of the big URL is put in front, the anchor and small image are
            // gone, and the other image stays.
            Assert.Equal("<img src=\"http://img/big.jpg\" alt=\"ai\" /><p>Hi</p><img src=\"http://img/other.png\" />", provider.GetItem(id, author, site.PortalSettings, ItemType.Post).Content);
        }

        [Fact]
        public void DateAsExpirationMakesALaterPostDateTheEndDate()
        {
            DateTime later = DateTime.Today.AddDays(3);
            Item item = NewItem("Expiring", "News", "Date as Expiration");
            item.DateCreated = later;
            string id = provider.NewItem(moduleLevelId, author, site.PortalSettings, item);
            // With the "Date as Expiration" category, a post date three days ahead becomes the
            // EndDate, while CreatedDate stays at the present time.
            Assert.Equal(later, Version("EndDate", id));
            Assert.InRange((DateTime)Version("CreatedDate", id), DateTime.Now.AddMinutes(-1), DateTime.Now);

            item.DateCreated = DateTime.Today.AddDays(-3);
            // A date three days back sets no EndDate.
            Assert.Equal(DBNull.Value, Version("EndDate", provider.NewItem(moduleLevelId, author, site.PortalSettings, item)));
            item = NewItem("Plain", "News");
            item.DateCreated = later;
            // Without that category, a later date sets no EndDate either; this call goes through a
            // fresh provider instance.
            Assert.Equal(DBNull.Value, Version("EndDate", new metaPostEngageNewsArticleProvider().NewItem(moduleLevelId, author, site.PortalSettings, item)));
        }

        [Fact]
        public void WithoutThePublishAdminRolesOnlyApprovalStatusUpToThreeIsListed()
        {
            Post("Approved", "News");
            string waiting = Post("Waiting", "News");
            // Status 4 is hidden from the author. A user in Chiefs, the admin role seeded above,
            // sees both versions.
            site.Sql("UPDATE Publish_ItemVersion SET ApprovalStatusId = 4 WHERE ItemId = @p0", Convert.ToInt32(waiting));
            Assert.Equal(new[] { "Approved" }, Titles(author, 10));
            Assert.Equal(new[] { "Approved", "Waiting" }, Titles(site.AddUser("chief", "Chiefs"), 10));
        }
    }
}
