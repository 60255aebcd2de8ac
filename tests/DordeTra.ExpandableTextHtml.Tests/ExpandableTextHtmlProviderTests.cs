/*
 * Tests the text/html provider for ExpandableTextHtml modules against a stub database. The
 * constructor adds an editor, a module titled Faq on tab 1 that Editors may edit, and the module's
 * ICG_ETH_Header setting. Items are posted with the module id as their parent. Each module is also
 * a style whose title is the module title and whose content is that header. Style detection posts
 * overwrite the style, and deleting the style puts the module's own title and header back.
 */
using System;

using DotNetNuke.Entities.Users;
using Xunit;

namespace DordeTra.Tests
{
    public class ExpandableTextHtmlProviderTests
    {
        private Site site = new Site("stubs/ExpandableTextHtml/ExpandableTextHtml.SqlDataProvider");
        private metaPostTextHtmlProvider provider = new metaPostTextHtmlProvider();
        private UserInfo editor;
        private int moduleId;

        public ExpandableTextHtmlProviderTests()
        {
            editor = site.AddUser("editor", "Editors");
            // AddModule returns a tab module id. The module id derived from it is what the header
            // setting and each item's ParentId refer to.
            moduleId = MetaPostServices.GetModuleIdByTabModuleId(site.AddModule("ExpandableTextHtml", 1, "Faq", "Editors"));
            // This header is what the module's style returns as its Content.
            site.Sql("INSERT INTO ModuleSettings VALUES (@p0, 'ICG_ETH_Header', '<h1>Head</h1>')", moduleId);
        }

        private string Post(string title, string parentId, string pageOrder)
        {
            Item item = new Item();
            item.Title = title;
            item.Content = "<p>" + title + " &amp; more</p>";
            item.ParentId = parentId;
            item.PageOrder = pageOrder;
            // The module level id "0" is the same for every call. The parent is the module id as
            // text, or null to test the refusal.
            return provider.NewItem("0", editor, site.PortalSettings, item);
        }

        private Item Get(object id, ItemType type)
        {
            return provider.GetItem(id.ToString(), editor, site.PortalSettings, type);
        }

        private Item Style(string id, string title, string content)
        {
            Item item = new Item();
            item.ItemType = ItemType.Style;
            // A style is addressed by its module id in both ItemId and StyleId.
            item.ItemId = item.StyleId = id;
            item.Title = title;
            item.Content = content;
            return item;
        }

        [Fact]
        public void ListsOneAccountForThePortal()
        {
            ModuleInfoStruct[] modules = provider.GetModulesForUser(editor, site.PortalSettings, provider.ProviderKey);
            // A single account named after the portal, "My Website", and the module type.
            Assert.Equal("My Website - ExpandableTextHtml", Assert.Single(modules).ModuleName);
        }

        [Fact]
        public void ListsModulesAsPagesOrTheirItemsSortedByTitle()
        {
            Post("Beta", moduleId.ToString(), "1");
            Post("Alpha", moduleId.ToString(), "2");
            // LiveWriterItemsAndTemplates lists each module once as a page titled "page/module
            // title".
            Item page = Assert.Single(provider.GetRecentItems("0", editor, site.PortalSettings, 10, RecentItemsRequestType.LiveWriterItemsAndTemplates, provider.ProviderKey));
            Assert.Equal("Home/Faq", page.Title);
            Item[] items = provider.GetRecentItems("0", editor, site.PortalSettings, 10, RecentItemsRequestType.StylesOnly, provider.ProviderKey);
            // StylesOnly lists the items as "module title - item title", sorted by title. Alpha
            // comes first although Beta was posted first with order 1.
            Assert.Equal(new[] { "Faq - Alpha", "Faq - Beta" }, Array.ConvertAll(items, i => i.Title));
            // A user who can edit no module gets an exception, not an empty list.
            MetaPostException none = Assert.Throws<MetaPostException>(() => provider.GetRecentItems("0", site.AddUser("reader"), site.PortalSettings, 10, RecentItemsRequestType.PostsOnly, provider.ProviderKey));
            Assert.Equal("NoModulesForUser", none.Code);
        }

        [Fact]
        public void AddsAndOpensAnItemAndTheModulesStyle()
        {
            string id = Post("Question", moduleId.ToString(), "3");
            Item item = Get(id, ItemType.Page);
            Assert.Equal("Question", item.Title);
            Assert.Equal("<p>Question & more</p>", item.Content);
            // ParentId is sent as the module id but read back as the module title.
            Assert.Equal("Faq", item.ParentId);
            Assert.Equal("3", item.PageOrder);
            // A second item of the same title answers its own id.
            string again = Post("Question", moduleId.ToString(), "4");
            Assert.NotEqual(id, again);
            Assert.Equal("4", Get(again, ItemType.Page).PageOrder);
            // The style is read by module id and shows the module's title and header setting.
            Item style = Get(moduleId, ItemType.Style);
            Assert.Equal("Faq", style.Title);
            Assert.Equal("<h1>Head</h1>", style.Content);
        }

        [Fact]
        public void StyleDetectionWritesThePostAndItsDeletionRestoresTheModule()
        {
            Item post = Style(moduleId.ToString(), "Detect", "<p>detect</p>");
            post.StyleDetectionPost = true;
            // NewItem answers the module id itself rather than a new item id.
            Assert.Equal(moduleId.ToString(), provider.NewItem("0", editor, site.PortalSettings, post));
            Item written = Get(moduleId, ItemType.Style);
            Assert.Equal("Detect", written.Title);
            Assert.Equal("<p>detect</p>", written.Content);
            // Here the install URL is the page alone, with no item id.
            Assert.Equal("/Default.aspx?tabid=1", MetaPostServices.GetTempInstallUrl(provider.ProviderKey));

            Assert.True(provider.DeleteItem(moduleId.ToString(), editor, site.PortalSettings, ItemType.Style));
            Item restored = Get(moduleId, ItemType.Style);
            Assert.Equal("Faq", restored.Title);
            Assert.Equal("<h1>Head</h1>", restored.Content);

            // The module taken off its page in between: the restore fails and says so.
            provider.NewItem("0", editor, site.PortalSettings, post);
            // Removing every TabModules row takes the module off its page.
            site.Sql("DELETE FROM TabModules");
            Assert.False(provider.DeleteItem(moduleId.ToString(), editor, site.PortalSettings, ItemType.Style));
        }

        [Fact]
        public void EditsAnItemAndTheStyleAndDeletesAnItem()
        {
            Item item = new Item();
            item.ItemId = Post("Old", moduleId.ToString(), "1");
            item.Title = "New";
            item.Content = "changed";
            item.PageOrder = "5";
            Assert.True(provider.EditItem("0", editor, site.PortalSettings, item));
            Item read = Get(item.ItemId, ItemType.Page);
            Assert.Equal("New", read.Title);
            Assert.Equal("5", read.PageOrder);

            // Editing the style replaces the module's header content.
            Assert.True(provider.EditItem("0", editor, site.PortalSettings, Style(moduleId.ToString(), "Renamed", "<h2>Other</h2>")));
            Assert.Equal("<h2>Other</h2>", Get(moduleId, ItemType.Style).Content);

            Assert.True(provider.DeleteItem(item.ItemId.ToString(), editor, site.PortalSettings, ItemType.Page));
            // Sql returns null when no row exists, so this proves the table is empty after the
            // delete.
            Assert.Null(site.Sql("SELECT ItemId FROM ICG_ETH_ExpandableTextHtmlc"));
        }

        [Fact]
        public void HasNoCategories()
        {
            // GetCategories answers null, and NewCategory throws FeatureNotImplemented.
            Assert.Null(provider.GetCategories("0", editor, site.PortalSettings));
            Assert.Equal("FeatureNotImplemented", Assert.Throws<MetaPostException>(() => provider.NewCategory("0", new NewItemCategory(), editor, site.PortalSettings)).Code);
        }

        [Fact]
        public void NewAndEditNeedAParentModule()
        {
            Assert.Equal("PageParentRequired", Assert.Throws<MetaPostException>(() => Post("Orphan", null, "1")).Code);
            Item item = new Item();
            item.ItemId = Post("Child", moduleId.ToString(), "1");
            item.ParentId = "0";
            // An edit that points ParentId at "0" is refused just like a new item with no parent.
            Assert.Equal("PageParentRequired", Assert.Throws<MetaPostException>(() => provider.EditItem("0", editor, site.PortalSettings, item)).Code);
        }
    }
}
