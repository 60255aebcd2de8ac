/*
 * Tests the forum provider, where each forum stands in for a module. The constructor adds two
 * members and a moderator, a Forum module on tab 1, and a group "Talk". It also points the SMTP
 * pickup directory at a Mail folder, deleted first so Mails sees only this test's messages.
 * Threads start through NewItem. Replies go as a blogging client sends them: GetItem builds a
 * template, the client writes above it, and EditItem receives the result.
 */
using System;
using System.IO;
using System.Linq;
using System.Web;

using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using Xunit;

namespace DordeTra.Tests
{
    public class ForumProviderTests
    {
        private Site site = new Site("stubs/Forum/Forum.SqlDataProvider");
        private PortalSettings ps;
        private metaPostForumsProvider provider = new metaPostForumsProvider();
        private UserInfo member, other, moderator;
        private int moduleId;
        private string mail = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Mail");

        public ForumProviderTests()
        {
            ps = site.PortalSettings;
            member = site.AddUser("member", "Members");
            other = site.AddUser("other", "Members");
            moderator = site.AddUser("moderator", "Moderators");
            site.AddModule("Forum", 1, "Forum");
            // The module just added has the largest ModuleID.
            moduleId = Convert.ToInt32(site.Sql("SELECT MAX(ModuleID) FROM Modules"));
            // Forum files every forum under GroupID 1, which is this group's id in a freshly built
            // database.
            site.Sql("INSERT INTO Forum_Groups (PortalID, ModuleID, Name) VALUES (0, @p0, 'Talk')", moduleId);
            if (Directory.Exists(mail)) Directory.Delete(mail, true);
            site.Sql("INSERT INTO HostSettings VALUES ('SMTPPickupDirectory', @p0)", mail);
        }

        // A forum: the Members get the permissions given, the Moderators moderate.
        private string Forum(string name, bool publicPosting, params int[] memberPermissions)
        {
            // last_insert_rowid in the same command returns the new forum's id.
            int id = Convert.ToInt32(site.Sql("INSERT INTO Forum_Forums (GroupID, Name, PublicPosting) VALUES (1, @p0, @p1); SELECT last_insert_rowid()", name, publicPosting));
            // The tests show permission 1 lets a member see a forum but not start a thread, while
            // permission 2 allows starting one.
            foreach (int permission in memberPermissions)
                site.Sql("INSERT INTO Forum_ForumPermission (ForumID, PermissionID, RoleID) SELECT @p0, @p1, RoleID FROM Roles WHERE RoleName = 'Members'", id, permission);
            // Every forum gives Moderators permission 4. With it they delete posts, get moderation
            // mail and reply to closed threads.
            site.Sql("INSERT INTO Forum_ForumPermission (ForumID, PermissionID, RoleID) SELECT @p0, 4, RoleID FROM Roles WHERE RoleName = 'Moderators'", id);
            return id.ToString();
        }

        private void Setting(string name, string value)
        {
            site.Sql("INSERT INTO ModuleSettings VALUES (@p0, @p1, @p2)", moduleId, name, value);
        }

        private string Start(string forumId, UserInfo user, string title, string content)
        {
            return provider.NewItem(forumId, user, ps, new Item { Title = title, Content = content });
        }

        // As a blogging client replies: the text above the template that GetItem gave.
        private string Reply(string postId, UserInfo user, string text)
        {
            // As a BlogPost, GetItem returns the reply template, and the user's text is put in
            // front of it.
            Item item = provider.GetItem(postId, user, ps, ItemType.BlogPost);
            item.Content = text + item.Content;
            item.ItemId = postId;
            // EditItem gets a null level id here, since the post id alone locates the thread.
            provider.EditItem(null, user, ps, item);
            // The reply is the newest post, so MAX(PostID) is its id.
            return site.Sql("SELECT MAX(PostID) FROM Forum_Posts").ToString();
        }

        private string Body(string postId)
        {
            return (string)site.Sql("SELECT Body FROM Forum_Posts WHERE PostID = @p0", Convert.ToInt32(postId));
        }

        private string[] Mails()
        {
            // Returns the text of every mail file, or none when no mail folder was made.
            return Directory.Exists(mail) ? Directory.GetFiles(mail).Select(File.ReadAllText).ToArray() : new string[0];
        }

        private string Code(Action action)
        {
            return Assert.Throws<MetaPostException>(action).Code;
        }

        [Fact]
        public void ListsTheForumsTheUserMayUse()
        {
            Forum("Staff", false);
            // Staff is neither public nor open to Members, so the member has no forum yet.
            Assert.Equal("NoModulesForUser", Code(() => provider.GetModulesForUser(member, ps, provider.ProviderKey)));
            Forum("Help", false, 1);
            Forum("Open", true);
            string mine = Forum("Mine", false);
            // A permission given to the member's user id, not a role, also lists the forum.
            site.Sql("INSERT INTO Forum_ForumPermission (ForumID, PermissionID, UserID) VALUES (@p0, 1, @p1)", Convert.ToInt32(mine), member.UserID);
            Forum("Old", false, 1);
            // An inactive forum and one of ForumType 2 both drop out of the member's list and the
            // host's.
            site.Sql("UPDATE Forum_Forums SET IsActive = 0 WHERE Name = 'Old'; UPDATE Forum_Forums SET ForumType = 2 WHERE Name = 'Open'");
            Forum("Public", true);
            // The module's Name setting becomes the first part of every forum name.
            Setting("Name", "Board");

            ModuleInfoStruct[] forums = provider.GetModulesForUser(member, ps, provider.ProviderKey);
            Assert.Equal(new[] { "Board :: Talk :: Help", "Board :: Talk :: Mine", "Board :: Talk :: Public" }, forums.Select(f => f.ModuleName));
            Assert.Equal("/Default.aspx?tabid=1", forums[0].Url);
            // The host sees every remaining forum, Staff included, sorted by name.
            Assert.Equal(new[] { "Help", "Mine", "Public", "Staff" }, provider.GetModulesForUser(site.User("host"), ps, provider.ProviderKey).Select(f => f.ModuleName.Split(' ').Last()));

            // With an sid=7 query on the current request, the URL uses tab 7 instead of the
            // module's tab 1.
            HttpContext.Current = new HttpContext(new HttpRequest("", "http://localhost/Default.aspx", "sid=7"), new HttpResponse(TextWriter.Null));
            Assert.Equal("/Default.aspx?tabid=7", provider.GetModulesForUser(member, ps, provider.ProviderKey)[0].Url);
        }

        [Fact]
        public void RecentItemsAreTheLastPostOfEachThreadOrEveryPostNewestFirst()
        {
            string forum = Forum("Help", true);
            string a = Start(forum, member, "A", "first");
            string a2 = Reply(a, other, "second");
            string b = Start(forum, member, "B", "other");

            Item[] last = provider.GetRecentItems(forum, member, ps, 10, RecentItemsRequestType.PostsOnly, provider.ProviderKey);
            // PostsOnly gives the last post of each thread, newest thread first. For thread A that
            // is the reply a2.
            Assert.Equal(new object[] { Convert.ToInt32(b), Convert.ToInt32(a2) }, last.Select(i => i.ItemId));
            // Each title carries its thread's post count, and the content of A's entry is the
            // thread's first post.
            Assert.Equal(new[] { "B (1)", "A (2)" }, last.Select(i => i.Title));
            Assert.Equal("first", last[1].Content);

            Item[] all = provider.GetRecentItems(forum, member, ps, 10, RecentItemsRequestType.RecentPagesOnly, provider.ProviderKey);
            // RecentPagesOnly lists every post, newest first.
            Assert.Equal(new object[] { Convert.ToInt32(b), Convert.ToInt32(a2), Convert.ToInt32(a) }, all.Select(i => i.ItemId));
        }

        [Fact]
        public void OpensAPostAsAReplyTemplateOrForEditing()
        {
            string forum = Forum("Help", true);
            string post = Start(forum, member, "Q", "question 0");
            // Builds a thread of seven posts, "question 0" to "question 6".
            for (int i = 1; i < 7; i++) post = Reply(post, member, "question " + i);

            string reply = provider.GetItem(post, other, ps, ItemType.BlogPost).Content;
            // Someone else gets a reply template starting with the reply marker.
            Assert.StartsWith("<br />Enter reply above this line.<!--more--><!--itcMore--><p style=\"font-weight:bold\">Previous posts shown", reply);
            // Five earlier posts are quoted, each grey, so "question 1" is in and the oldest,
            // "question 0", is not.
            Assert.Equal(5, reply.Split(new[] { "color:#bbbbbb" }, StringSplitOptions.None).Length - 1);
            Assert.Contains("question 1", reply);
            Assert.DoesNotContain("question 0", reply);

            // The author of the post gets the edit form, marked by the removal line.
            Assert.Contains("Remove this line and everything above it", provider.GetItem(post, member, ps, ItemType.BlogPost).Content);
            Assert.Equal("NoPostAvailable", Code(() => provider.GetItem("99", member, ps, ItemType.BlogPost)));
        }

        [Fact]
        public void StartsAThreadWithMailAndQueuesItOnAModeratedForum()
        {
            Setting("MailNotification", "True");
            string forum = Forum("Help", true);
            site.Sql("INSERT INTO Forum_TrackedForums VALUES (@p0, @p1)", Convert.ToInt32(forum), other.UserID);
            string id = Start(forum, member, "Hello", "<p>Hi</p>");
            // The body is stored with its markup HTML-encoded.
            Assert.Equal("&lt;p&gt;Hi&lt;/p&gt;", Body(id));
            // The user tracking the forum gets one mail whose subject names the forum and the
            // thread.
            Assert.Contains("[Help] NewThread: Hello", Assert.Single(Mails()));

            string moderated = Forum("Checked", true);
            site.Sql("UPDATE Forum_Forums SET IsModerated = 1 WHERE ForumID = @p0", Convert.ToInt32(moderated));
            id = Start(moderated, member, "Wait", "queued");
            // In a moderated forum the post is stored unapproved, and the moderator is mailed.
            Assert.Equal(false, site.Sql("SELECT IsApproved FROM Forum_Posts WHERE PostID = @p0", Convert.ToInt32(id)));
            Assert.Contains(Mails(), m => m.Contains("To: moderator@localhost") && m.Contains("NewPostInModerationQueue"));
        }

        [Fact]
        public void RepliesFromTheTemplateAndEditsOnesOwnPost()
        {
            string forum = Forum("Help", true);
            string id = Start(forum, member, "Q", "question");
            string reply = Reply(id, other, "Thanks");
            // Only the text above the template is kept, with the more mark, encoded. The quoted
            // part is dropped.
            Assert.Equal("Thanks&lt;!--more--&gt;", Body(reply));
            Assert.Equal("question", Body(id));

            provider.EditItem(forum, member, ps, new Item { ItemId = id, Title = "Q2", Content = "changed" });
            Assert.Equal("changed", Body(id));
            // The author's edit changes the post in place. The thread still has its two posts.
            Assert.Equal(2L, site.Sql("SELECT COUNT(*) FROM Forum_Posts"));
        }

        [Fact]
        public void ModeratorsDeleteWithMailAndOthersOnlyStyleDetectionPosts()
        {
            Setting("MailNotification", "True");
            string forum = Forum("Help", true);
            string id = Start(forum, member, "Q", "question");
            // A member who is not a moderator cannot delete even their own post.
            Assert.Equal("NoDeleteRights", Code(() => provider.DeleteItem(id, member, ps, ItemType.BlogPost)));
            Assert.True(provider.DeleteItem(id, moderator, ps, ItemType.BlogPost));
            Assert.Null(site.Sql("SELECT PostID FROM Forum_Posts"));
            // Deleting the thread mails its author and confirms to the moderator.
            Assert.Contains(Mails(), m => m.Contains("To: member@localhost") && m.Contains("ThreadDeleted:"));
            Assert.Contains(Mails(), m => m.Contains("To: moderator@localhost") && m.Contains("ThreadDeletedDone"));

            Directory.Delete(mail, true);
            const string guid = "3bfe001a-32de-4114-a6b4-4005b770f6d7";
            // A post whose title and content carry this fixed string may be deleted by its author,
            // and no mail is sent.
            id = Start(forum, member, "Style " + guid, guid);
            Assert.True(provider.DeleteItem(id, member, ps, ItemType.BlogPost));
            Assert.Null(site.Sql("SELECT PostID FROM Forum_Posts"));
            Assert.Empty(Mails());
        }

        [Fact]
        public void FiltersBadWordsAndStripsHtmlAsTheForumIsSet()
        {
            Setting("EnableBadWordFilter", "True");
            Setting("FilterSubject", "True");
            Setting("DisableHTMLPosting", "True");
            site.Sql("INSERT INTO Forum_FilterWords VALUES ('darn', '****')");
            string id = Start(Forum("Help", true), member, "Darn <b>it</b>", "<p>a darn <i>thing</i></p>");
            // Bad words are replaced and markup stripped in the body, and in the subject too
            // because FilterSubject is on.
            Assert.Equal("a **** thing", Body(id));
            Assert.Equal("**** it", site.Sql("SELECT Subject FROM Forum_Posts"));
        }

        [Fact]
        public void ARestrictedForumNeedsTheRightToStartAThread()
        {
            // Permission 1 alone cannot start a thread, while a forum with permission 2 accepts
            // one.
            Assert.Equal("NoPostPrivilege", Code(() => Start(Forum("Help", false, 1), member, "Q", "q")));
            Start(Forum("Team", false, 2), member, "Q", "q");
        }

        [Fact]
        public void AClosedThreadTakesRepliesFromModeratorsOnly()
        {
            string id = Start(Forum("Help", true), member, "Q", "question");
            site.Sql("UPDATE Forum_Threads SET IsClosed = 1");
            // A closed thread refuses replies from a member but takes one from a moderator.
            Assert.Equal("NoReplyPrivilege", Code(() => Reply(id, other, "late")));
            Reply(id, moderator, "closing note");
        }

        [Fact]
        public void OnlyTheAuthorOrAModeratorEditsAPost()
        {
            string id = Start(Forum("Help", true), member, "Q", "question");
            // Another member editing the post gets NoEditPrivilege, while the moderator's edit
            // goes through.
            Assert.Equal("NoEditPrivilege", Code(() => provider.EditItem(null, other, ps, new Item { ItemId = id, Title = "X", Content = "x" })));
            provider.EditItem(null, moderator, ps, new Item { ItemId = id, Title = "Q", Content = "tidied" });
            Assert.Equal("tidied", Body(id));
        }

        [Fact]
        public void OnlyBlogPostItemsAreSplitAtTheMoreMark()
        {
            string id = Start(Forum("Help", true), member, "Q", "question");
            // With ItemType Page, the itcMore mark is not a split point. The whole content becomes
            // a new post stored encoded, without the ExtendedContent.
            provider.EditItem(null, other, ps, new Item { ItemId = id, Title = "Re", Content = "a<!--itcMore-->b", ExtendedContent = "quoted", ItemType = ItemType.Page });
            Assert.Equal("a&lt;!--itcMore--&gt;b", Body(site.Sql("SELECT MAX(PostID) FROM Forum_Posts").ToString()));
        }
    }
}
