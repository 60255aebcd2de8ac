/*
 * Tests the Announcements metaPost provider against a stub DotNetNuke site built from two SQL
 * provider scripts. The constructor sets up an "editor" user and one Announcements module, and the
 * module's tab module id is the module-level id passed to the provider calls. Posts go in through
 * NewItem and are read back through GetItem, GetRecentItems or raw SQL. Some tests change the
 * site's tables directly to reach the missing-row and module-version cases. The last two tests
 * call the version helper and the info adapter directly, without the provider.
 */
using System;
using System.IO;

using DotNetNuke.Entities.Users;
using DotNetNuke.Modules.Announcements;
using MetaPostProvider.Announcements;
using Xunit;

namespace DordeTra.Tests
{
    public class AnnouncementsProviderTests
    {
        /// <summary>
        /// xUnit creates a new instance of this class for each test, so every test gets its own
        /// Site object and provider.
        /// </summary>
        private Site site = new Site("stubs/Announcements/Announcements.SqlDataProvider", "MetaPostProvider.Announcements/sql/itcmetapost_Announcements.SqlDataProvider");
        private metaPostAnnouncementsProvider provider = new metaPostAnnouncementsProvider();
        private UserInfo editor;
        private int tabModuleId;

        public AnnouncementsProviderTests()
        {
            editor = site.AddUser("editor", "Editors");
            // The role given here matches the editor's role, which is why GetModulesForUser lists
            // this module for editor but not for a user added without a role.
            tabModuleId = site.AddModule("Announcements", 1, "News", "Editors");
        }

        /// <summary>
        /// Sets only the title and content, so StartDate keeps its default, and returns the new
        /// item's id as the string NewItem gives back.
        /// </summary>
        private string Post(string title, string content, UserInfo user)
        {
            Item item = new Item();
            item.Title = title;
            item.Content = content;
            return provider.NewItem(tabModuleId.ToString(), user, site.PortalSettings, item);
        }

        [Fact]
        public void ListsTheUsersModulesAndNoneForAUserWithoutRights()
        {
            ModuleInfoStruct[] modules = provider.GetModulesForUser(editor, site.PortalSettings, provider.ProviderKey);
            Assert.Single(modules);
            Assert.Equal(tabModuleId.ToString(), modules[0].ModuleLevelId);
            // The module name is the tab name followed by its path in parentheses.
            Assert.Equal("News (/Home)", modules[0].ModuleName);
            Assert.Empty(provider.GetModulesForUser(site.AddUser("reader"), site.PortalSettings, provider.ProviderKey));
        }

        [Fact]
        public void RecentItemsHonourTheCountAndAnEmptyModuleIsAnError()
        {
            // An empty module is reported as an error with code RecentPostsError rather than as an
            // empty array.
            MetaPostException empty = Assert.Throws<MetaPostException>(() => provider.GetRecentItems(tabModuleId.ToString(), editor, site.PortalSettings, 5, RecentItemsRequestType.PostsOnly, provider.ProviderKey));
            Assert.Equal("RecentPostsError", empty.Code);
            Post("one", "1", editor);
            Post("two", "2", editor);
            Post("three", "3", editor);
            Assert.Equal(2, provider.GetRecentItems(tabModuleId.ToString(), editor, site.PortalSettings, 2, RecentItemsRequestType.PostsOnly, provider.ProviderKey).Length);
            // A count of 0 is expected to return exactly one of the three posts, neither none nor
            // all of them.
            Assert.Single(provider.GetRecentItems(tabModuleId.ToString(), editor, site.PortalSettings, 0, RecentItemsRequestType.PostsOnly, provider.ProviderKey));
        }

        [Fact]
        public void OpensAnAnnouncement()
        {
            Item item = new Item();
            item.Title = "Opening";
            // The raw ampersand must come back unchanged, so the encoding applied on save is
            // undone when the item is read back.
            item.Content = "<p>Fish & chips</p>";
            item.StartDate = new DateTime(2026, 3, 4, 15, 0, 0, DateTimeKind.Local);
            string id = provider.NewItem(tabModuleId.ToString(), editor, site.PortalSettings, item);

            Item read = provider.GetItem(id, editor, site.PortalSettings, ItemType.Post);
            Assert.Equal("Opening", read.Title);
            Assert.Equal("<p>Fish & chips</p>", read.Content);
            // AuthorId carries the user's display name as the stub site sets it, not a numeric id.
            Assert.Equal("editor Display", read.AuthorId);
            // The 15:00 start is read back as midnight of the same day, matching the adapter's cut
            // to the date.
            Assert.Equal(new DateTime(2026, 3, 4), read.StartDate);
        }

        [Fact]
        public void PublishesWithAnUploadedPictureThatTheSavedPostShows()
        {
            string folder = Path.Combine(site.PortalSettings.HomeDirectoryMapPath, provider.ImageUploadPath);
            Directory.CreateDirectory(folder + MetaPostServices.PendingFolder);
            File.WriteAllText(folder + MetaPostServices.PendingFolder + "cat.png", "picture");
            string url = site.PortalSettings.HomeDirectory + provider.ImageUploadPath;

            // The image src points into the pending folder; on save the provider moves the file
            // out of it and drops that segment from the URL, as the three asserts below check.
            string id = Post("Cat", "<img src=\"http://localhost" + url + MetaPostServices.PendingFolder + "cat.png\" />", editor);

            Assert.Equal("<img src=\"http://localhost" + url + "cat.png\" />", provider.GetItem(id, editor, site.PortalSettings, ItemType.Post).Content);
            Assert.True(File.Exists(folder + "cat.png"));
            Assert.False(File.Exists(folder + MetaPostServices.PendingFolder + "cat.png"));
        }

        [Fact]
        public void EditsAnAnnouncementAndRefusesOneThatNoLongerExists()
        {
            string id = Post("Draft", "old", editor);
            Item item = new Item();
            item.ItemId = id;
            item.Title = "Final";
            item.Content = "new";
            Assert.True(provider.EditItem(tabModuleId.ToString(), editor, site.PortalSettings, item));
            Assert.Equal("Final", provider.GetItem(id, editor, site.PortalSettings, ItemType.Post).Title);

            // Gone from the table, it is gone from the module lookup too: the cast there throws,
            // as the provider's comment says, before UpdateAnnouncement's own check.
            site.Sql("DELETE FROM Announcements WHERE ItemID = @p0", Convert.ToInt32(id));
            Assert.Throws<NullReferenceException>(() => provider.EditItem(tabModuleId.ToString(), editor, site.PortalSettings, item));
        }

        [Fact]
        public void DeletesAnAnnouncement()
        {
            string id = Post("Gone", "soon", editor);
            Assert.True(provider.DeleteItem(id, editor, site.PortalSettings, ItemType.Post));
            // Site.Sql returns null when the query finds no row, which shows the delete removed
            // the record.
            Assert.Null(site.Sql("SELECT ItemID FROM Announcements WHERE ItemID = @p0", Convert.ToInt32(id)));
        }

        [Fact]
        public void RefusesAnUnauthorisedUserOnAddAndEdit()
        {
            UserInfo reader = site.AddUser("reader");
            // reader was added without a role, so adding is refused with a MetaPostException.
            Assert.Throws<MetaPostException>(() => Post("No", "no", reader));
            Item item = new Item();
            // The item exists and was posted by editor, so the refusal below comes from reader's
            // rights, not from a missing item.
            item.ItemId = Post("Yes", "yes", editor);
            Assert.Throws<MetaPostException>(() => provider.EditItem(tabModuleId.ToString(), reader, site.PortalSettings, item));
        }

        [Fact]
        public void TheFactoryChoosesTheControllerByVersionAndRefusesOldOnes()
        {
            // The factory takes the module id, so the tab module id is converted first.
            int moduleId = MetaPostServices.GetModuleIdByTabModuleId(tabModuleId);
            Assert.IsType<ControllerFactory.AnnouncementsController_4_0_0>(ControllerFactory.CreateController(0, moduleId));
            // With no WHERE clause, every DesktopModules row gets this version, including the
            // Announcements row the factory reads. 03.03.05 still gets a controller, while
            // 03.03.04 is refused with code SupportedVersions when posting.
            site.Sql("UPDATE DesktopModules SET Version = '03.03.05'");
            Assert.IsType<ControllerFactory.AnnouncementsController_3_3_5>(ControllerFactory.CreateController(0, moduleId));
            site.Sql("UPDATE DesktopModules SET Version = '03.03.04'");
            Assert.Equal("SupportedVersions", Assert.Throws<MetaPostException>(() => Post("Old", "old", editor)).Code);
        }

        [Fact]
        public void ModuleVersionComparesAsVersions()
        {
            ModuleVersion version = new ModuleVersion(0, "Announcements");
            // The stored version compares equal to "4.0.0" although the argument is not
            // zero-padded, so parts are compared as numbers. 04.00.01 is newer only by its last
            // part.
            Assert.True(version.IsVersionEqualTo("4.0.0"));
            Assert.True(version.IsVersionOlderThan("04.00.01"));
            Assert.True(version.IsVersionEqualOrNewerThan("03.10.00"));
            Assert.False(version.IsVersionEqualOrNewerThan("10.00.00"));
        }

        [Fact]
        public void TheAdapterEncodesTheContentAndCutsASetStartDateToMidnight()
        {
            AnnouncementInfo info = new AnnouncementInfo();
            Item item = new Item();
            item.ItemId = 3;
            item.Title = "A &amp; B";
            item.Content = "<b>x</b>";
            // info is passed by ref and filled in place from the item.
            AnnouncementsInfoAdapter.FillAnnouncementInfo(ref info, item, 7, editor);
            Assert.Equal("A & B", info.Title);
            Assert.Equal("&lt;b&gt;x&lt;/b&gt;", info.Description);
            // With no StartDate set, PublishDate is taken as the current time.
            Assert.InRange(info.PublishDate, DateTime.Now.AddMinutes(-1), DateTime.Now);

            item.StartDate = new DateTime(2026, 5, 6, 22, 30, 0, DateTimeKind.Utc);
            AnnouncementsInfoAdapter.FillAnnouncementInfo(ref info, item, 7, editor);
            // The UTC start is converted to local time before the time of day is dropped: 22:30
            // UTC on May 6 becomes midnight May 7 in a zone two hours ahead of UTC.
            Assert.Equal(item.StartDate.ToLocalTime().Date, info.PublishDate);
        }
    }
}
