// Stand-in for the DNN Forum module (third-party, not in this project): the groups, forums, threads,
// posts and forum users that DordeTra.Forum calls, over the tables of Forum.SqlDataProvider.
using System;
using System.Collections;
using System.Collections.Generic;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Modules.Forum
{
    public class GroupInfo
    {
        public int GroupID;
        public int PortalID;
        public int ModuleID;
        public string Name;
    }

    public class GroupController
    {
        public GroupInfo GroupGet(int groupId)
        {
            return CBO.FillObject<GroupInfo>(DataProvider.Instance().ExecuteReader("Forum_GroupGet", groupId));
        }
    }

    public class ForumInfo
    {
        public int ForumID;
        public int GroupID;
        public int ModuleID;
        public int PortalID;
        public string Name;
        public bool IsActive;
        public bool IsModerated;
        public int ForumType;
        public bool PublicView;
        public bool PublicPosting;

        /// <summary>
        /// The stand-in keeps no cache: every read goes to the tables (so for all Reset* methods).
        /// </summary>
        public static void ResetForumInfo(int forumId)
        {
        }
    }

    public class ForumController
    {
        public ForumInfo GetForum(int forumId)
        {
            return CBO.FillObject<ForumInfo>(DataProvider.Instance().ExecuteReader("Forum_ForumGet", forumId));
        }
    }

    /// <summary>
    /// The forums a user has chosen to see; only constructed by the callers.
    /// </summary>
    public class UserForumsController
    {
    }

    public class ForumUser
    {
        public int UserID = Null.NullInteger;
        public string Username;
        public string DisplayName;
        public string Email;
        /// <summary>
        /// Whether the user's posts skip a moderated forum's queue (with the unmoderated right).
        /// </summary>
        public bool IsTrusted;
    }

    public class ForumUserController
    {
        public ForumUser UserGet(int portalId, int userId, int moduleId)
        {
            return CBO.FillObject<ForumUser>(DataProvider.Instance().ExecuteReader("Forum_UserGet", portalId, userId));
        }

        public static void ResetForumUser(int userId)
        {
        }
    }

    public class ThreadInfo
    {
        public int ThreadID;
        public int ForumID;
        public int ModuleID;
        public int PortalID;
        public bool IsClosed;
        /// <summary>
        /// The subject, body (HTML-encoded) and date of the thread's first post.
        /// </summary>
        public string Subject;
        public string Body;
        public DateTime CreatedDate;
        public int StartedByUserID;
        /// <summary>
        /// The thread's approved posts.
        /// </summary>
        public int TotalPosts;
        public int LastApprovedPostID = Null.NullInteger;

        public ForumInfo ParentForum
        {
            get { return new ForumController().GetForum(ForumID); }
        }

        public ForumUser StartedByUser
        {
            get { return new ForumUserController().UserGet(PortalID, StartedByUserID, ModuleID); }
        }

        /// <summary>
        /// Null while no post of the thread is approved.
        /// </summary>
        public PostInfo LastApprovedPost
        {
            get { return LastApprovedPostID == Null.NullInteger ? null : PostInfo.GetPostInfo(LastApprovedPostID, PortalID); }
        }

        public static void ResetThreadInfo(int threadId)
        {
        }
    }

    public class ThreadController
    {
        public ThreadInfo ThreadGet(int threadId)
        {
            return CBO.FillObject<ThreadInfo>(DataProvider.Instance().ExecuteReader("Forum_ThreadGet", threadId));
        }

        /// <summary>
        /// One page of the forum's threads (forum id -1: every forum of the module), the thread
        /// with the latest post first; totalRecords: all the threads there.
        /// </summary>
        public List<ThreadInfo> ThreadListGetCached(int moduleId, int forumId, int pageSize, int pageIndex, string filter, int portalId, ref int totalRecords)
        {
            totalRecords = Convert.ToInt32(DataProvider.Instance().ExecuteScalar("Forum_ThreadCount", moduleId, forumId));
            return CBO.FillCollection<ThreadInfo>(DataProvider.Instance().ExecuteReader("Forum_ThreadList", moduleId, forumId, pageSize, pageIndex));
        }

        public static void ResetThreadListCached(int forumId, int moduleId)
        {
        }
    }

    public class PostInfo
    {
        public int PostID = Null.NullInteger;
        public int ParentPostID;
        public int ThreadID;
        public int ForumID;
        public int ModuleId;
        public int PortalID;
        public int UserID = Null.NullInteger;
        public string Subject;
        /// <summary>
        /// HTML-encoded, as the callers store it.
        /// </summary>
        public string Body;
        public DateTime CreatedDate;
        public bool IsApproved;

        /// <summary>
        /// Null once the author's user is gone.
        /// </summary>
        public ForumUser Author
        {
            get { return new ForumUserController().UserGet(PortalID, UserID, ModuleId); }
        }

        public ThreadInfo ParentThread
        {
            get { return new ThreadController().ThreadGet(ThreadID); }
        }

        public static PostInfo GetPostInfo(int postId, int portalId)
        {
            return new PostController().PostGet(postId, portalId);
        }

        public static void ResetPostInfo(int postId)
        {
        }
    }

    public class PostController
    {
        public PostInfo PostGet(int postId, int portalId)
        {
            return CBO.FillObject<PostInfo>(DataProvider.Instance().ExecuteReader("Forum_PostGet", postId));
        }

        /// <summary>
        /// The thread's approved posts, oldest first.
        /// </summary>
        public ArrayList PostGetAllForThread(int threadId, int portalId)
        {
            return new ArrayList(CBO.FillCollection<PostInfo>(DataProvider.Instance().ExecuteReader("Forum_PostGetAllForThread", threadId)));
        }

        /// <summary>
        /// Adds a reply to the parent post, or with parent 0 a new thread (closed as isClosed
        /// says); returns the post's id, which for a new thread is the thread's id. On a moderated
        /// forum the post waits for approval unless its author is trusted and may post unmoderated.
        /// Pinning, the attachment, icon and poll are not kept by the stand-in.
        /// </summary>
        public int PostAdd(int parentPostId, int forumId, int userId, string remoteAddr, bool notify, string subject, string body, bool isPinned, DateTime createdDate,
            bool isClosed, int objectId, string attachmentUrl, int portalId, int iconId, int pollId, bool isModerated, int groupId)
        {
            bool approved = !isModerated || (new ForumUserController().UserGet(portalId, userId, -1).IsTrusted && new ModuleSecurity(-1, -1, forumId, userId).IsUnmoderated());
            return Convert.ToInt32(DataProvider.Instance().ExecuteScalar("Forum_PostAdd", parentPostId, forumId, userId, remoteAddr, notify, subject, body, isClosed, createdDate, approved));
        }

        /// <summary>
        /// Saves the post's subject and body; the thread's pinning and closing stay as they are.
        /// </summary>
        public void PostUpdate(int threadId, int postId, bool notify, string subject, string body, bool isPinned, DateTime updatedDate, bool isClosed, int updatedByUser,
            string attachmentUrl, int portalId, int iconId, int pollId)
        {
            DataProvider.Instance().ExecuteNonQuery("Forum_PostUpdate", postId, notify, subject, body, updatedDate, updatedByUser);
        }

        /// <summary>
        /// Deletes the post; the first post of a thread takes the whole thread with it.
        /// </summary>
        public void PostDelete(int postId, int moduleId, string notes, int portalId, int groupId)
        {
            DataProvider.Instance().ExecuteNonQuery("Forum_PostDelete", postId);
        }
    }
}
