/*
 * Tests the article provider against a fresh site for each test, built by Site from DNN's install
 * script and the DNNArticle one; xUnit makes a new instance per test, so the field initializers
 * and the constructor rebuild the database every time. The constructor adds an editor in the
 * Editors role, a DNNArticle module on tab 1 that Editors may edit, and three categories. The
 * helpers write module settings and create articles and pages through the provider's NewItem, so
 * each test then checks the provider only through its public calls and a few direct SQL reads.
 */
using System;
using System.IO;

using DotNetNuke.Entities.Users;
using Xunit;

namespace DordeTra.Tests
{
    public class DNNArticleProviderTests
    {
        /// <summary>
        /// Runs before the constructor body, which needs the new database and the request that Site
        /// sets up.
        /// </summary>
        private Site site = new Site("stubs/DNNArticle/DNNArticle.SqlDataProvider");
        private metaPostDNNArtilceProvider provider = new metaPostDNNArtilceProvider();
        private UserInfo editor;
        /// <summary>
        /// Kept as a string because the provider takes module-level ids as strings, and test
        /// results are compared with it as such.
        /// </summary>
        private string tabModuleId;
        private int moduleId;

        public DNNArticleProviderTests()
        {
            editor = site.AddUser("editor", "Editors");
            tabModuleId = site.AddModule("DNNArticle", 1, "Articles", "Editors").ToString();
            // The articles, settings and categories are keyed by the module id, which differs from
            // the tab-module id once a module is placed more than once.
            moduleId = MetaPostServices.GetModuleIdByTabModuleId(Convert.ToInt32(tabModuleId));
            foreach (string title in new[] { "News", "Tech.Notes", "Sport" })
            {
                // The view order is the row count before each insert (0, 1, 2). The tests expect
                // these back as "1 News", "2 Tech Notes" and "3 Sport", numbered from 1 and with
                // the dot shown as a space.
                site.Sql("INSERT INTO DNNArticleCategory (ModuleID, Title, ViewOrder) VALUES (@p0, @p1, (SELECT COUNT(*) FROM DNNArticleCategory))", moduleId, title);
            }
        }

        private void Setting(string name, string value)
        {
            // The values are, in column order, the module id, the name and the value. Tests call
            // this between provider calls and expect the next call to see the setting.
            site.Sql("INSERT INTO ModuleSettings VALUES (@p0, @p1, @p2)", moduleId, name, value);
        }

        private string Post(UserInfo user, string title, string content, params string[] categories)
        {
            Item item = new Item();
            item.Title = title;
            item.Content = content;
            item.Categories = categories;
            return provider.NewItem(tabModuleId, user, site.PortalSettings, item);
        }

        /// <summary>
        /// A null pageOrder leaves the number to the provider, which gives the next one after the
        /// article's highest.
        /// </summary>
        private string Page(string parentId, string title, string pageOrder)
        {
            Item item = new Item();
            item.ItemType = ItemType.Page;
            item.ParentId = parentId;
            item.Title = title;
            item.Content = title + " text";
            item.PageOrder = pageOrder;
            return provider.NewItem(tabModuleId, editor, site.PortalSettings, item);
        }

        [Fact]
        public void ListsTheModulesWhoseEditAddOrApproveRolesHoldTheUser()
        {
            Assert.Equal(tabModuleId, Assert.Single(provider.GetModulesForUser(editor, site.PortalSettings, provider.ProviderKey)).ModuleLevelId);
            UserInfo writer = site.AddUser("writer", "Writers");
            Assert.Empty(provider.GetModulesForUser(writer, site.PortalSettings, provider.ProviderKey));
            // Roles are given as a semicolon-separated list; adding Writers to AddRoles is enough
            // to list the module for the writer.
            Setting("AddRoles", "Writers;");
            Assert.Single(provider.GetModulesForUser(writer, site.PortalSettings, provider.ProviderKey));

            // With the only module deleted, the call throws NoModulesForUser, while the writer
            // with no matching module earlier got an empty list.
            site.Sql("UPDATE Modules SET IsDeleted = 1");
            Assert.Equal("NoModulesForUser", Assert.Throws<MetaPostException>(() => provider.GetModulesForUser(editor, site.PortalSettings, provider.ProviderKey)).Code);
        }

        [Fact]
        public void RecentArticlesAreTheUsersOwnOrAllForAnApprover()
        {
            // Before any article exists, the call throws RecentPostsError instead of giving an
            // empty list.
            Assert.Equal("RecentPostsError", Assert.Throws<MetaPostException>(() => provider.GetRecentItems(tabModuleId, editor, site.PortalSettings, 10, RecentItemsRequestType.PostsOnly, provider.ProviderKey)).Code);
            Post(editor, "Mine", "m");
            Post(site.AddUser("other", "Editors"), "Theirs", "t");
            Setting("ApproveRoles", "Approvers");
            UserInfo approver = site.AddUser("approver", "Approvers");

            // The editor is not in ApproveRoles, so only the editor's own article is returned; the
            // approver gets both.
            Assert.Equal("Mine", Assert.Single(provider.GetRecentItems(tabModuleId, editor, site.PortalSettings, 10, RecentItemsRequestType.PostsOnly, provider.ProviderKey)).Title);
            Assert.Equal(2, provider.GetRecentItems(tabModuleId, approver, site.PortalSettings, 10, RecentItemsRequestType.PostsOnly, provider.ProviderKey).Length);

            // The same module placed a second time: its tab-module id is not the module id.
            site.Sql("INSERT INTO TabModules (TabID, ModuleID, ModuleTitle) VALUES (1, @p0, 'Articles')", moduleId);
            string secondPage = site.Sql("SELECT MAX(TabModuleID) FROM TabModules").ToString();
            // Both tab-module ids lead to the same module's articles.
            Assert.Equal(2, provider.GetRecentItems(secondPage, approver, site.PortalSettings, 10, RecentItemsRequestType.PostsOnly, provider.ProviderKey).Length);
        }

        [Fact]
        public void RecentPagesGiveAsManyAsAsked()
        {
            string article = Post(editor, "Book", "b");
            Page(article, "One", null);
            Page(article, "Two", null);
            Page(article, "Three", null);
            Item[] pages = provider.GetRecentItems(tabModuleId, editor, site.PortalSettings, 2, RecentItemsRequestType.RecentPagesOnly, provider.ProviderKey);
            // Three pages exist, so asking for two gives the two newest, newest first.
            Assert.Equal(new[] { "Three", "Two" }, Array.ConvertAll(pages, p => p.Title));
        }

        [Fact]
        public void OpensAnArticleAndAPage()
        {
            Item item = new Item();
            item.Title = "Fish &amp; chips";
            item.Content = "<p>Short</p>";
            item.ExtendedContent = "<p>Long</p>";
            item.Categories = new[] { "2 Tech Notes" };
            string id = provider.NewItem(tabModuleId, editor, site.PortalSettings, item);

            Item read = provider.GetItem(id, editor, site.PortalSettings, ItemType.Post);
            // The HTML-encoded title is stored and read back decoded.
            Assert.Equal("Fish & chips", read.Title);
            // The summary and the extended text come back joined by a more marker.
            Assert.Equal("<p>Short</p><!--more--><p>Long</p>", read.Content);
            Assert.Equal(new[] { "2 Tech Notes" }, read.Categories);
            // AuthorId is the display name, which AddUser makes as the user name followed by "
            // Display".
            Assert.Equal("editor Display", read.AuthorId);

            Item page = provider.GetItem(Page(id, "Chapter", "4"), editor, site.PortalSettings, ItemType.Page);
            // The page's ParentId is given back as the parent's title in its encoded form, not as
            // the article's id.
            Assert.Equal("Fish &amp; chips", page.ParentId);
            Assert.Equal("4", page.PageOrder);
            Assert.Equal("Chapter text", page.Content);
        }

        [Fact]
        public void ANewArticleWithoutCategoriesTakesTheFirstAndIsMailedWhenAsked()
        {
            string folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mail");
            // The folder is emptied first so that the single file found below is this test's mail.
            if (Directory.Exists(folder)) Directory.Delete(folder, true);
            site.Sql("INSERT INTO HostSettings VALUES ('SMTPPickupDirectory', @p0)", folder);
            Setting("IsSendEmail", "true");
            Setting("Email", "chief@localhost");

            string id = Post(editor, "Hello", "world");
            // No categories were given, so the article is filed under the first one, in view
            // order.
            Assert.Equal(new[] { "1 News" }, provider.GetItem(id, editor, site.PortalSettings, ItemType.Post).Categories);
            string mail = File.ReadAllText(Assert.Single(Directory.GetFiles(folder)));
            Assert.Contains("To: chief@localhost", mail);
            Assert.Contains("Subject: New Article", mail);
            // The test looks for the Base64 form of the UTF-8 text ":Hello", since the subject
            // text is not found in plain form in the mail file.
            Assert.Contains(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(":Hello")), mail);
        }

        [Fact]
        public void ANewPageNeedsAParentAndTakesTheNextNumber()
        {
            Assert.Equal("PageParentRequired", Assert.Throws<MetaPostException>(() => Page(null, "Orphan", null)).Code);
            string article = Post(editor, "Book", "b");
            Page(article, "Five", "5");
            // The pages so far are numbered up to 5, so a page with no number gets 6.
            Assert.Equal("6", provider.GetItem(Page(article, "Next", null), editor, site.PortalSettings, ItemType.Page).PageOrder);
        }

        [Fact]
        public void EditsAndDeletesAnArticleAndAPage()
        {
            string id = Post(editor, "Draft", "old", "1 News");
            string pageId = Page(id, "P", null);
            Item item = new Item();
            item.ItemId = id;
            item.Title = "Final";
            item.Content = "new";
            item.Categories = new[] { "3 Sport" };
            Assert.True(provider.EditItem(tabModuleId, editor, site.PortalSettings, item));
            Item read = provider.GetItem(id, editor, site.PortalSettings, ItemType.Post);
            Assert.Equal("Final", read.Title);
            // Editing replaces the categories; "1 News" is gone.
            Assert.Equal(new[] { "3 Sport" }, read.Categories);

            Item page = new Item();
            page.ItemType = ItemType.Page;
            page.ItemId = pageId;
            page.ParentId = id;
            page.Title = "P2";
            page.Content = "changed";
            Assert.True(provider.EditItem(tabModuleId, editor, site.PortalSettings, page));
            Assert.Equal("changed", provider.GetItem(pageId, editor, site.PortalSettings, ItemType.Page).Content);

            // Only the author (or an approver) in one of the user's modules edits or deletes them.
            UserInfo reader = site.AddUser("reader"), other = site.AddUser("other", "Editors");
            foreach (UserInfo user in new[] { reader, other })
            {
                Assert.Equal("NotAuthorized", Assert.Throws<MetaPostException>(() => provider.EditItem(tabModuleId, user, site.PortalSettings, item)).Code);
                Assert.Equal("NotAuthorized", Assert.Throws<MetaPostException>(() => provider.EditItem(tabModuleId, user, site.PortalSettings, page)).Code);
                Assert.Equal("NotAuthorized", Assert.Throws<MetaPostException>(() => provider.DeleteItem(pageId, user, site.PortalSettings, ItemType.Page)).Code);
                Assert.Equal("NotAuthorized", Assert.Throws<MetaPostException>(() => provider.DeleteItem(id, user, site.PortalSettings, ItemType.Post)).Code);
            }
            // The refused edits left the page's content as it was.
            Assert.Equal("changed", provider.GetItem(pageId, editor, site.PortalSettings, ItemType.Page).Content);

            Assert.True(provider.DeleteItem(pageId, editor, site.PortalSettings, ItemType.Page));
            // Sql gives null when the query returns no row, so this shows the page row is gone.
            Assert.Null(site.Sql("SELECT ItemID FROM DNNArticlePage"));
            Assert.True(provider.DeleteItem(id, editor, site.PortalSettings, ItemType.Post));
            Assert.Null(site.Sql("SELECT ItemID FROM DNNArticle"));
        }

        [Fact]
        public void ListsTheModulesCategoriesNumberedAndTheArticlesWithThePrimaryFlagged()
        {
            Assert.Equal(new[] { "1 News", "2 Tech Notes", "3 Sport" }, Array.ConvertAll(provider.GetCategories(tabModuleId, editor, site.PortalSettings), c => c.CategoryName));
            string id = Post(editor, "Both", "b", "3 Sport", "1 News");
            ItemCategory[] categories = provider.GetItemCategories(id, editor, site.PortalSettings);
            // The categories come back in view order, whatever order the post gave them.
            Assert.Equal(new[] { "1 News", "3 Sport" }, Array.ConvertAll(categories, c => c.CategoryName));
            // "3 Sport" was named first in the post, so it is the primary one.
            Assert.Equal(new[] { false, true }, Array.ConvertAll(categories, c => c.IsPrimary));
        }

        [Fact]
        public void AnArticleIsApprovedByAutoApproveOrTheApproveRoles()
        {
            Func<string, object> approved = id => site.Sql("SELECT IsApproved FROM DNNArticle WHERE ItemID = @p0", Convert.ToInt32(id));
            // The editor is in no approve role and AutoApprove is not set, so the article waits
            // for approval.
            Assert.Equal(false, approved(Post(editor, "Waits", "w")));
            Setting("ApproveRoles", "Approvers");
            Assert.Equal(true, approved(Post(site.AddUser("approver", "Approvers"), "Approver's", "a")));
            Setting("AutoApprove", "True");
            // With AutoApprove set to True, the same editor's article is approved at once.
            Assert.Equal(true, approved(Post(editor, "Auto", "a")));
        }

        [Fact]
        public void CategoriesAreMatchedByTheirNumberedNames()
        {
            string id = Post(editor, "Tagged", "t", "9 Tech Notes", " 3 Sport ", "Sport", "2 Unknown");
            // Matching goes by the name after the number. "9 Tech Notes" finds Tech Notes and the
            // padded " 3 Sport " finds Sport, while "2 Unknown" adds nothing. Each category
            // appears once.
            Assert.Equal(new[] { "2 Tech Notes", "3 Sport" }, provider.GetItem(id, editor, site.PortalSettings, ItemType.Post).Categories);
        }

        [Fact]
        public void TheSummaryAndExtendedContentSplitBothWays()
        {
            string id = Post(editor, "Only", "<p>all</p>");
            // A post's Content is stored in the Description column.
            Assert.Equal("<p>all</p>", site.Sql("SELECT Description FROM DNNArticle WHERE ItemID = @p0", Convert.ToInt32(id)));
            // With no extended content, the Content column holds an empty string.
            Assert.Equal("", site.Sql("SELECT Content FROM DNNArticle WHERE ItemID = @p0", Convert.ToInt32(id)));
            // Reading it back still appends the more marker after the summary.
            Assert.Equal("<p>all</p><!--more-->", provider.GetItem(id, editor, site.PortalSettings, ItemType.Post).Content);
        }
    }
}
