/*
 * Tests the newsletter provider over OnyakAXCampaign rows, where the portal is the single account
 * "0" and CampaignSecuredRoles holds the semicolon-separated roles allowed to see a campaign.
 * Campaign inserts a row with description, subject and body derived from its name and returns the
 * new id. Edit and RecentTitles wrap the provider calls for a chosen user. The tests fix which
 * campaigns a user sees: run type 0, the same portal, and a matching role or administrator or host
 * rights. They also fix how subject and body map to title and content, that only style-detection
 * posts are added and deleted, and how ampersands in RSS tokens are stored.
 */
using System;

using DotNetNuke.Entities.Users;
using Xunit;

namespace DordeTra.Tests
{
    public class NewslettersProviderTests
    {
        private Site site = new Site("stubs/OnyakTechAxon/OnyakTechAxon.SqlDataProvider");
        private metaPostTextHtmlProvider provider = new metaPostTextHtmlProvider();
        private UserInfo editor;

        public NewslettersProviderTests()
        {
            editor = site.AddUser("editor", "Editors");
        }

        private int Campaign(string name, string roles, int runType = 0, int portalId = 0)
        {
            // Subject and body are the name with a suffix, so "Spring" gets "Spring subject" and
            // "Spring body".
            site.Sql("INSERT INTO OnyakAXCampaign (PortalID, RunType, Name, Description, Subject, BodyContent, CampaignSecuredRoles, CreateDate) VALUES (@p0, @p1, @p2, @p2 || ' text', @p2 || ' subject', @p2 || ' body', @p3, '2026-02-03 04:05:06')", portalId, runType, name, roles);
            return Convert.ToInt32(site.Sql("SELECT MAX(CampaignSystemID) FROM OnyakAXCampaign"));
        }

        private bool Edit(int id, string title, string content, UserInfo user)
        {
            Item item = new Item();
            item.ItemId = id.ToString();
            item.Title = title;
            item.Content = content;
            return provider.EditItem("0", user, site.PortalSettings, item);
        }

        private string[] RecentTitles(UserInfo user)
        {
            // The count passed is 1, yet later asserts expect two titles, so the result here is
            // not cut to that count.
            return Array.ConvertAll(provider.GetRecentItems("0", user, site.PortalSettings, 1, RecentItemsRequestType.PostsOnly, provider.ProviderKey), i => i.Title);
        }

        [Fact]
        public void ListsOneAccountNamedAfterThePortal()
        {
            ModuleInfoStruct module = Assert.Single(provider.GetModulesForUser(editor, site.PortalSettings, provider.ProviderKey));
            Assert.Equal("Newsletters for My Website", module.ModuleName);
            Assert.Equal("0", module.ModuleLevelId);
        }

        [Fact]
        public void RecentCampaignsAreThoseOfRunTypeZeroOnThisPortalThatTheUserMaySee()
        {
            Campaign("Spring", "Sales;Editors");
            Campaign("Sales only", "Sales");
            Campaign("Scheduled", "Editors", 1);
            Campaign("Elsewhere", "Editors", 0, 1);
            // Only Spring qualifies for the editor: Sales only lacks Editors, Scheduled has run
            // type 1, and Elsewhere is on portal 1.
            Assert.Equal(new[] { "Spring" }, RecentTitles(editor));
            // The admin also sees Sales only, but still not the run type 1 campaign or the one on
            // the other portal.
            Assert.Equal(new[] { "Spring", "Sales only" }, RecentTitles(site.User("admin")));
        }

        [Fact]
        public void OpensACampaignAndNothingOfOneTheUserMayNotSee()
        {
            Item item = provider.GetItem(Campaign("Spring", "Editors").ToString(), editor, site.PortalSettings, ItemType.Post);
            Assert.Equal("Spring subject", item.Title);
            Assert.Equal("Spring body", item.Content);
            // For a campaign the user may not see, an item with a null Title comes back instead of
            // an exception.
            Assert.Null(provider.GetItem(Campaign("Secret", "Sales").ToString(), editor, site.PortalSettings, ItemType.Post).Title);
        }

        [Fact]
        public void EditsSubjectAndBodyWhileItsReaderIsOpenAndNotForAUserWithoutTheRoles()
        {
            int id = Campaign("Spring", "Editors");
            Assert.True(Edit(id, "New subject", "New body", editor));
            Assert.Equal("New subject", site.Sql("SELECT Subject FROM OnyakAXCampaign WHERE CampaignSystemID = @p0", id));
            Assert.Equal("New body", site.Sql("SELECT BodyContent FROM OnyakAXCampaign WHERE CampaignSystemID = @p0", id));

            // For a user without the role, the edit still reports true, but the stored subject
            // stays as before.
            Assert.True(Edit(id, "Hacked", "Hacked", site.AddUser("reader")));
            Assert.Equal("New subject", site.Sql("SELECT Subject FROM OnyakAXCampaign WHERE CampaignSystemID = @p0", id));
        }

        [Fact]
        public void OnlyAStyleDetectionPostIsAddedAndDeleted()
        {
            Item style = new Item();
            style.StyleDetectionPost = true;
            // A style-detection post is given the id "1", and only that id can be deleted.
            Assert.Equal("1", provider.NewItem("0", editor, site.PortalSettings, style));
            Assert.True(provider.DeleteItem("1", editor, site.PortalSettings, ItemType.Post));
            Assert.Equal("FeatureNotImplemented", Assert.Throws<MetaPostException>(() => provider.NewItem("0", editor, site.PortalSettings, new Item())).Code);
            // "01" is refused, so the delete matches the id text exactly, not its number.
            Assert.Equal("FeatureNotImplemented", Assert.Throws<MetaPostException>(() => provider.DeleteItem("01", editor, site.PortalSettings, ItemType.Post)).Code);
        }

        [Fact]
        public void HasNoCategories()
        {
            // No categories means null, not an empty array.
            Assert.Null(provider.GetCategories("0", editor, site.PortalSettings));
        }

        [Fact]
        public void AdministratorsInAnyCaseSeeAllOthersNeedAnExactUntrimmedRole()
        {
            // The space after the semicolon makes the second role " Editors", and the lowercase
            // "editors" differs from the editor's role.
            Campaign("Spring", "Sales; Editors");
            Campaign("Summer", "editors");
            Assert.Empty(RecentTitles(editor));
            // An Administrators role named in any case, and the host user, see every campaign.
            Assert.Equal(new[] { "Spring", "Summer" }, RecentTitles(site.AddUser("boss", "ADMINISTRATORS")));
            Assert.Equal(new[] { "Spring", "Summer" }, RecentTitles(site.User("host")));
            // A role whose name keeps the leading space matches " Editors" exactly.
            Assert.Equal(new[] { "Spring" }, RecentTitles(site.AddUser("clerk", " Editors")));
        }

        [Fact]
        public void DecodesAmpersandsInsideRssTokensOnly()
        {
            int id = Campaign("Spring", "Editors");
            Edit(id, "S", "a&amp;b [RSS::http://x/?a=1&amp;b=2] [RSS::c&amp;amp;d]", editor);
            // Outside RSS tokens, &amp; is kept; inside a token one level is decoded, so
            // "&amp;amp;" becomes "&amp;".
            Assert.Equal("a&amp;b [RSS::http://x/?a=1&b=2] [RSS::c&amp;d]", site.Sql("SELECT BodyContent FROM OnyakAXCampaign WHERE CampaignSystemID = @p0", id));
        }
    }
}
