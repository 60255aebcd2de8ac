using System;

namespace DordeTra
{
    /// <summary>
    /// A post, page or style as the blogging client sends and receives it.
    /// </summary>
    public class Item
    {
        /// <summary>
        /// Object, not string: providers store both "-1" and -1 in it.
        /// </summary>
        public object ItemId;
        public string Title;
        public string Content;
        public string Summary;
        public string ExtendedContent;
        public string[] Categories = new string[0];
        public string AuthorId;
        public DateTime DateCreated;
        public DateTime StartDate;
        public string Link;
        public string Permalink;
        public string Keywords;
        public string SeoFriendlyTitle;
        public string ParentId;
        public string PageOrder;
        public string StyleId;
        public bool StyleDetectionPost;
        public bool Publish;
        public ItemType ItemType;
    }

    /// <summary>
    /// Post and BlogPost are one thing under two names.
    /// </summary>
    public enum ItemType
    {
        Post = 0,
        BlogPost = 0,
        Page = 1,
        Style = 2
    }

    public enum RecentItemsRequestType
    {
        PostsOnly,
        RecentPagesOnly,
        StylesOnly,
        LiveWriterItemsAndTemplates
    }

    /// <summary>
    /// Two kinds of id: a module-level id (the ModuleLevelId that GetModulesForUser hands out) and
    /// a module id; the names of each kind are equal values.
    /// </summary>
    public enum AuthorizationType
    {
        PermissionToAdd = 0,
        ModuleLevelId = 0,
        New = 0,
        Edit = 0,
        RecentPosts = 0,
        UserName = 0,
        PermissionToEdit = 1,
        ModuleId = 1,
        Update = 1
    }

    /// <summary>
    /// One blog (account) of the user as the client lists it.
    /// </summary>
    public struct ModuleInfoStruct
    {
        public string ModuleLevelId;
        public string ModuleName;
        public string Url;
    }

    /// <summary>
    /// A DNN module instance on a page.
    /// </summary>
    public struct DnnModuleInfoStruct
    {
        public int ModuleId;
        public int TabModuleId;
        public int TabId;
        public string TabPath;
        public string ModuleTitle;
        public DateTime CreatedDate;
    }

    public struct ItemCategoryInfo
    {
        public int CategoryId;
        public int ParentId;
        public string CategoryName;
        public string Description;
        public string HtmlUrl;
        public string RssUrl;
    }

    public struct ItemCategory
    {
        public string CategoryId;
        public string CategoryName;
        public bool IsPrimary;
    }

    public struct NewItemCategory
    {
        public string Name;
        public int ParentId;
        public string Description;
    }

    public class MetaPostException : Exception
    {
        private string _Code;

        public string Code
        {
            get { return _Code; }
        }

        public MetaPostException(string code, string message)
            : base(message)
        {
            _Code = code;
        }
    }
}
