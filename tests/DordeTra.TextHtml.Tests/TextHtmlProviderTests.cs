/*
 * Tests the Text/HTML provider against HtmlText rows that keep numbered versions of a module's
 * content, each with a state and a published flag. The constructor adds one Text/HTML module
 * editable by Editors and seeds version 1 as published, HTML-encoded content with a relative
 * picture. Post builds an item whose ItemId and StyleId are both the module id. Get opens the item
 * as a page, and Newest reads a column from the highest version. The tests cover drafts,
 * publishing under a workflow setting, the install URL, style-detection posts and their undo, and
 * refusals.
 */
using System;

using DotNetNuke.Entities.Users;
using Xunit;

namespace DordeTra.Tests
{
    public class TextHtmlProviderTests
    {
        private Site site = new Site("stubs/Html/Html.SqlDataProvider", "DordeTra.TextHtml/sql/prisaDex_TextHtml.SqlDataProvider");
        private metaPostTextHtmlProvider provider = new metaPostTextHtmlProvider();
        private UserInfo editor;
        private int tabModuleId;
        /// <summary>
        /// Module id as text, since the provider's item and style ids are strings.
        /// </summary>
        private string moduleId;

        public TextHtmlProviderTests()
        {
            editor = site.AddUser("editor", "Editors");
            tabModuleId = site.AddModule("Text/HTML", 1, "Welcome", "Editors");
            moduleId = MetaPostServices.GetModuleIdByTabModuleId(tabModuleId).ToString();
            // Version 1 is seeded with StateID 1 and as published, with encoded markup and a
            // picture path relative to the portal.
            site.Sql("INSERT INTO HtmlText (ModuleID, Content, Version, StateID, IsPublished, CreatedByUserID, CreatedOnDate) VALUES (@p0, '&lt;img src=&quot;pic.png&quot;&gt; Hi', 1, 1, 1, @p1, '2026-01-02')", Convert.ToInt32(moduleId), editor.UserID);
        }

        private Item Post(string title, string content, bool publish)
        {
            Item item = new Item();
            item.ItemId = item.StyleId = moduleId;
            item.Title = title;
            item.Content = content;
            item.Publish = publish;
            return item;
        }

        private Item Get()
        {
            return provider.GetItem(moduleId, editor, site.PortalSettings, ItemType.Page);
        }

        private object Newest(string column)
        {
            // Ordering by Version descending with LIMIT 1 reads the highest version.
            return site.Sql("SELECT " + column + " FROM HtmlText ORDER BY Version DESC LIMIT 1");
        }

        [Fact]
        public void ListsThePortal()
        {
            Assert.Equal("My Website", Assert.Single(provider.GetModulesForUser(editor, site.PortalSettings, provider.ProviderKey)).ModuleName);
        }

        [Fact]
        public void ListsTheUsersModulesAndTwentyMeansAll()
        {
            site.AddModule("Text/HTML", 1, "Second", "Editors");
            Assert.Single(provider.GetRecentItems("0", editor, site.PortalSettings, 1, RecentItemsRequestType.RecentPagesOnly, provider.ProviderKey));
            // With two modules the editor may edit, a count of 1 returns one of them and a count
            // of 20 returns both.
            Assert.Equal(2, provider.GetRecentItems("0", editor, site.PortalSettings, 20, RecentItemsRequestType.RecentPagesOnly, provider.ProviderKey).Length);
            // A user with no editable Text/HTML module gets NoModulesForUser.
            Assert.Equal("NoModulesForUser", Assert.Throws<MetaPostException>(() => provider.GetRecentItems("0", site.AddUser("reader"), site.PortalSettings, 5, RecentItemsRequestType.RecentPagesOnly, provider.ProviderKey)).Code);
        }

        [Fact]
        public void OpensTheModulesText()
        {
            Item item = Get();
            Assert.Equal("Welcome", item.Title);
            // Stored content is decoded, and the relative picture gains the portal's /Portals/0/
            // prefix.
            Assert.Equal("<img src=\"/Portals/0/pic.png\"> Hi", item.Content);
            // The author is the display name of the user who created the version.
            Assert.Equal("editor Display", item.AuthorId);
        }

        [Fact]
        public void EditsTheTextAndTitleAsADraft()
        {
            Assert.True(provider.EditItem("0", editor, site.PortalSettings, Post("Hello", "<b>A & B</b>", false)));
            // The draft is stored HTML-encoded as a new version with StateID 2, and the module
            // title is updated at once.
            Assert.Equal("&lt;b&gt;A &amp; B&lt;/b&gt;", Newest("Content"));
            Assert.Equal(2, Newest("StateID"));
            Assert.Equal("Hello", Get().Title);
            // The published version stays; a second draft is saved over the first.
            Assert.Equal(true, site.Sql("SELECT IsPublished FROM HtmlText WHERE Version = 1"));
            provider.EditItem("0", editor, site.PortalSettings, Post("Hello", "again", false));
            // A second draft overwrites version 2 instead of adding version 3.
            Assert.Equal(2, Newest("Version"));
            // The install URL names only the tab, with no language.
            Assert.Equal("/Default.aspx?tabid=1", MetaPostServices.GetTempInstallUrl(provider.ProviderKey));
        }

        [Fact]
        public void PublishesDirectlyOrForReviewByTheModulesWorkflow()
        {
            // With WorkflowID 1 a published edit gets StateID 1; after the setting becomes 2, the
            // same kind of edit gets StateID 3.
            site.Sql("INSERT INTO TabModuleSettings VALUES (@p0, 'WorkflowID', '1')", tabModuleId);
            provider.EditItem("0", editor, site.PortalSettings, Post("Welcome", "direct", true));
            Assert.Equal(1, Newest("StateID"));
            site.Sql("UPDATE TabModuleSettings SET SettingValue = '2'");
            provider.EditItem("0", editor, site.PortalSettings, Post("Welcome", "review", true));
            Assert.Equal(3, Newest("StateID"));
        }

        [Fact]
        public void TheExtendedContentIsTheTextSaved()
        {
            Item item = Post("Welcome", "intro", false);
            item.ExtendedContent = "body";
            provider.EditItem("0", editor, site.PortalSettings, item);
            // Extended content, when present, is what gets saved instead of Content.
            Assert.Equal("body", Newest("Content"));
        }

        [Fact]
        public void StyleDetectionWritesThePostAndItsDeletionRestoresTheModule()
        {
            Item post = Post("Detect", "<p>detect</p>", true);
            post.StyleDetectionPost = true;
            // NewItem returns the module id and shows the post in place of the module's text.
            Assert.Equal(moduleId, provider.NewItem("0", editor, site.PortalSettings, post));
            Assert.Equal("<p>detect</p>", Get().Content);

            // Deleting it puts back the original title and content.
            Assert.True(provider.DeleteItem(moduleId, editor, site.PortalSettings, ItemType.Page));
            Item restored = Get();
            Assert.Equal("Welcome", restored.Title);
            Assert.Equal("<img src=\"/Portals/0/pic.png\"> Hi", restored.Content);
        }

        [Fact]
        public void StyleDetectionOnAModuleWithNoTextAndWhatItDoesNotDo()
        {
            // With the saved style id cleared, the delete has no style post to undo and is
            // refused, just as a plain NewItem is.
            MetaPostServices.SetTempStyleValue(editor.UserID, "styleId", null);
            Assert.Equal("FeatureNotImplemented", Assert.Throws<MetaPostException>(() => provider.DeleteItem(moduleId, editor, site.PortalSettings, ItemType.Page)).Code);
            Assert.Equal("FeatureNotImplemented", Assert.Throws<MetaPostException>(() => provider.NewItem("0", editor, site.PortalSettings, Post("Plain", "x", true))).Code);

            site.Sql("DELETE FROM HtmlText");
            Item post = Post("Detect", "<p>detect</p>", true);
            post.StyleDetectionPost = true;
            // With no version to replace, the style post is still written and stored encoded.
            Assert.Equal(moduleId, provider.NewItem("0", editor, site.PortalSettings, post));
            Assert.Equal("&lt;p&gt;detect&lt;/p&gt;", Newest("Content"));
            // No previous content is saved for restoring, since the module had none.
            Assert.Null(MetaPostServices.GetTempStyleValue(editor.UserID, "content"));
        }

        [Fact]
        public void RefusesAnotherPortalAndAModuleTheUserMayNotEdit()
        {
            // Account "1" is another portal than the site's portal 0, so the post is refused.
            Assert.Equal("NotAuthorized", Assert.Throws<MetaPostException>(() => provider.NewItem("1", editor, site.PortalSettings, Post("x", "x", true))).Code);
            UserInfo reader = site.AddUser("reader");
            Item post = Post("x", "x", true);
            Assert.Equal("NotAuthorized", Assert.Throws<MetaPostException>(() => provider.EditItem("0", reader, site.PortalSettings, post)).Code);
            post.StyleDetectionPost = true;
            Assert.Equal("NotAuthorized", Assert.Throws<MetaPostException>(() => provider.NewItem("0", reader, site.PortalSettings, post)).Code);
            Assert.Equal("Welcome", Get().Title);
            // After the refusals the title and the single seeded row are unchanged.
            Assert.Equal(1L, site.Sql("SELECT COUNT(*) FROM HtmlText"));
        }
    }
}
