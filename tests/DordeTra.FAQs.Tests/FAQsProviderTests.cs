/*
 * Tests the FAQs provider on a database built from a stub script plus the module's own SQL script.
 * The constructor adds an editor and a FAQs module titled Questions on tab 1 that Editors may
 * edit. It keeps two ids: the tab module id, which is the level id the provider takes, and the
 * module id, which FAQsCategory rows are keyed on. Questions are stored HTML-encoded. A question
 * that contains markup is served as a split post: the title becomes a notice and the question
 * joins the answer.
 */
using System;

using DotNetNuke.Entities.Users;
using Xunit;

namespace DordeTra.Tests
{
    public class FAQsProviderTests
    {
        private Site site = new Site("stubs/FAQs/FAQs.SqlDataProvider", "DordeTra.FAQs/sql/itcmetapost_faqs.SqlDataProvider");
        private metaPostFAQsProvider provider = new metaPostFAQsProvider();
        private UserInfo editor;
        private string tabModuleId;
        private int moduleId;

        public FAQsProviderTests()
        {
            editor = site.AddUser("editor", "Editors");
            tabModuleId = site.AddModule("FAQs", 1, "Questions", "Editors").ToString();
            moduleId = MetaPostServices.GetModuleIdByTabModuleId(Convert.ToInt32(tabModuleId));
        }

        private int Category(string name)
        {
            site.Sql("INSERT INTO FAQsCategory (ModuleID, FaqCategoryName) VALUES (@p0, @p1)", moduleId, name);
            // Same names may repeat. MAX(FaqCategoryID) returns the row just inserted, so two
            // "Same" categories get two ids.
            return Convert.ToInt32(site.Sql("SELECT MAX(FaqCategoryID) FROM FAQsCategory"));
        }

        private Item Faq(string title, string content, params string[] categories)
        {
            Item item = new Item();
            item.Title = title;
            item.Content = content;
            item.Categories = categories;
            return item;
        }

        private string Post(Item item, UserInfo user = null)
        {
            // With no user given, the editor posts.
            return provider.NewItem(tabModuleId, user ?? editor, site.PortalSettings, item);
        }

        private Item Get(string id)
        {
            return provider.GetItem(id, editor, site.PortalSettings, ItemType.Post);
        }

        [Fact]
        public void ListsTheUsersFaqModules()
        {
            ModuleInfoStruct module = Assert.Single(provider.GetModulesForUser(editor, site.PortalSettings, provider.ProviderKey));
            Assert.Equal(tabModuleId, module.ModuleLevelId);
            // The module title joined with the page path, "/Home".
            Assert.Equal("Questions (/Home)", module.ModuleName);
        }

        [Fact]
        public void RecentFaqsHaveTitlesWithoutTagsAndAnEmptyModuleIsAnError()
        {
            // A module without FAQs throws RecentPostsError rather than returning an empty list.
            Assert.Equal("RecentPostsError", Assert.Throws<MetaPostException>(() => provider.GetRecentItems(tabModuleId, editor, site.PortalSettings, 5, RecentItemsRequestType.PostsOnly, provider.ProviderKey)).Code);
            Post(Faq("<b>Why</b>?", "Because."));
            Item item = Assert.Single(provider.GetRecentItems(tabModuleId, editor, site.PortalSettings, 5, RecentItemsRequestType.PostsOnly, provider.ProviderKey));
            // Markup is stripped from the question for the recent list's title.
            Assert.Equal("Why?", item.Title);
            Assert.Equal("Because.", item.Content);
        }

        [Fact]
        public void OpensAFaqWithAPlainQuestion()
        {
            Item item = Get(Post(Faq("How?", "<p>So.</p>")));
            Assert.Equal("How?", item.Title);
            Assert.Equal("<p>So.</p>", item.Content);
            // AuthorId holds the editor's name followed by "Display".
            Assert.Equal("editor Display", item.AuthorId);
        }

        [Fact]
        public void AddsAFaqInACategoryAndListsTheModulesCategories()
        {
            int general = Category("General");
            Category("Billing");
            string id = Post(Faq("Q", "A", "General"));
            // Every category of the module is listed, in the order inserted here.
            Assert.Equal(new[] { "General", "Billing" }, Array.ConvertAll(provider.GetCategories(tabModuleId, editor, site.PortalSettings), c => c.CategoryName));
            ItemCategory category = Assert.Single(provider.GetItemCategories(id, editor, site.PortalSettings));
            Assert.Equal(general.ToString(), category.CategoryId);
            Assert.Equal("General", category.CategoryName);
            // A FAQ posted with no category has no categories.
            Assert.Empty(provider.GetItemCategories(Post(Faq("Q2", "A2")), editor, site.PortalSettings));
        }

        [Fact]
        public void EditsAFaq()
        {
            Item item = Faq("Changed?", "Yes.");
            item.ItemId = Post(Faq("Q", "A"));
            Assert.True(provider.EditItem(tabModuleId, editor, site.PortalSettings, item));
            Assert.Equal("Changed?", Get((string)item.ItemId).Title);
            Assert.Equal("Yes.", Get((string)item.ItemId).Content);
        }

        [Fact]
        public void DeletesAFaq()
        {
            string id = Post(Faq("Q", "A"));
            Assert.True(provider.DeleteItem(id, editor, site.PortalSettings, ItemType.Post));
            Assert.Null(site.Sql("SELECT ItemID FROM FAQs WHERE ItemID = @p0", Convert.ToInt32(id)));
        }

        [Fact]
        public void RefusesAnUnauthorisedUserOnAddAndEdit()
        {
            UserInfo reader = site.AddUser("reader");
            // A user without the Editors role is refused with NotAuthorized on both add and edit.
            Assert.Equal("NotAuthorized", Assert.Throws<MetaPostException>(() => Post(Faq("Q", "A"), reader)).Code);
            Item item = Faq("Q", "A");
            item.ItemId = Post(Faq("Q", "A"));
            Assert.Equal("NotAuthorized", Assert.Throws<MetaPostException>(() => provider.EditItem(tabModuleId, reader, site.PortalSettings, item)).Code);
        }

        [Fact]
        public void AQuestionWithHtmlGoesOutAsASplitPostAndComesBackFromOne()
        {
            string id = Post(Faq("<em>Which</em> one?", "This one."));
            Item item = Get(id);
            // Because the question holds markup, the title is replaced by a notice.
            Assert.Equal("Titles which contain HTML are managed as a split post.", item.Title);
            // The content is the question, then the more mark, then the answer.
            Assert.Equal("<em>Which</em> one?<!--more-->This one.", item.Content);

            // On edit, the title "ignored" is dropped. Content supplies the question and
            // ExtendedContent the answer, and they are rejoined on the next read.
            item = Faq("ignored", "<em>Which</em> two?");
            item.ExtendedContent = "That one.";
            item.ItemId = id;
            provider.EditItem(tabModuleId, editor, site.PortalSettings, item);
            Assert.Equal("<em>Which</em> two?<!--more-->That one.", Get(id).Content);
        }

        [Fact]
        public void StoresTheTextEncodedAndReadsItDecoded()
        {
            string id = Post(Faq("Fish & chips?", "x < y & \"z\""));
            // The question is stored with its ampersand encoded, and GetItem decodes both fields.
            Assert.Equal("Fish &amp; chips?", site.Sql("SELECT Question FROM FAQs WHERE ItemID = @p0", Convert.ToInt32(id)));
            Assert.Equal("Fish & chips?", Get(id).Title);
            Assert.Equal("x < y & \"z\"", Get(id).Content);
        }

        [Fact]
        public void TheLastCategoryOfTheNameWinsAndAnUnknownNameGivesNone()
        {
            Category("Same");
            int last = Category("Same");
            // With two categories of one name, the later one is used.
            Assert.Equal(last.ToString(), provider.GetItemCategories(Post(Faq("Q", "A", "Same")), editor, site.PortalSettings)[0].CategoryId);
            // Name matching is case-sensitive: "same" matches nothing, so the FAQ gets no
            // category.
            Assert.Empty(provider.GetItemCategories(Post(Faq("Q", "A", "same")), editor, site.PortalSettings));
        }
    }
}
