// Stand-in for the Engage: Publish module (third-party, not in this project): the members that
// DordeTra.EngagePublish calls, over the tables, view and procedures of
// EngagePublish.SqlDataProvider.
using System;
using System.Collections;
using System.Data;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace Engage.Dnn.Publish
{
    /// <summary>
    /// An item (article or category) as one of its versions. Dates are strings, as the callers
    /// assign them.
    /// </summary>
    public class Item
    {
        public int ItemId = -1;
        public int ItemVersionId = -1;
        public int PortalId;
        public string Name;
        public string Description;
        public string CreatedDate;
        public string StartDate;
        public string EndDate;
        public string LastUpdated;
        public int DisplayTabId = -1;
        public int ModuleId = -1;
        public int AuthorUserId = -1;
        public int ApprovalStatusId;
        public string Thumbnail;
        public string MetaKeywords;
        public string MetaDescription;
        public string MetaTitle;

        /// <summary>
        /// Deletes the item, all its versions and its relationships.
        /// </summary>
        public static void DeleteItem(int itemId)
        {
            DataProvider.Instance().ExecuteNonQuery("Publish_DeleteItem", itemId);
        }

        internal static object ToDate(string date)
        {
            return string.IsNullOrEmpty(date) ? null : (object)Convert.ToDateTime(date);
        }
    }

    public class Article : Item
    {
        public string ArticleText;

        /// <summary>
        /// The article's current version, or null.
        /// </summary>
        public static Article GetArticle(int itemId)
        {
            return CBO.FillObject<Article>(DataProvider.Instance().ExecuteReader("Publish_GetArticle", itemId));
        }

        /// <summary>
        /// A new article of the portal, not saved yet, starting now.
        /// </summary>
        public static Article Create(int portalId)
        {
            Article article = new Article();
            article.PortalId = portalId;
            article.StartDate = DateTime.Now.ToString();
            return article;
        }

        /// <summary>
        /// Saves the article as its new current version (a new article gets its item first) and
        /// sets ItemId and ItemVersionId.
        /// </summary>
        public void Save(int revisingUserId)
        {
            if (ItemId == -1)
            {
                ItemId = Convert.ToInt32(DataProvider.Instance().ExecuteScalar("Publish_AddItem", 1, PortalId, Guid.NewGuid().ToString()));
            }
            ItemVersionId = Convert.ToInt32(DataProvider.Instance().ExecuteScalar("Publish_AddArticleVersion", ItemId, Name, Description, ToDate(CreatedDate), ToDate(StartDate),
                ToDate(EndDate), ToDate(LastUpdated), DisplayTabId, ModuleId, AuthorUserId, revisingUserId, ApprovalStatusId, Thumbnail, MetaKeywords, MetaDescription, MetaTitle, ArticleText));
        }
    }

    public class Category : Item
    {
        /// <summary>
        /// The portal's categories, a row for each relationship to a parent: ItemId, Name,
        /// ParentItemId, RelationshipTypeId.
        /// </summary>
        public static DataTable GetCategoriesHierarchy(int portalId)
        {
            DataTable categories = new DataTable();
            using (IDataReader reader = DataProvider.Instance().ExecuteReader("Publish_GetCategoriesHierarchy", portalId))
            {
                categories.Load(reader);
            }
            return categories;
        }
    }

    /// <summary>
    /// A relationship of an item's version (the child) to another item (the parent).
    /// </summary>
    public class ItemRelationship
    {
        public int ParentItemId;

        public static void AddItemRelationship(int childItemId, int childItemVersionId, int parentItemId, int relationshipTypeId, string startDate, string endDate, int sortOrder)
        {
            DataProvider.Instance().ExecuteNonQuery("Publish_AddItemRelationship", childItemId, childItemVersionId, parentItemId, relationshipTypeId,
                Item.ToDate(startDate), Item.ToDate(endDate), sortOrder);
        }

        /// <summary>
        /// The version's relationships of that type; with isActive, only those whose dates hold now.
        /// </summary>
        public static ArrayList GetItemRelationships(int childItemId, int childItemVersionId, int relationshipTypeId, bool isActive)
        {
            return new ArrayList(CBO.FillCollection<ItemRelationship>(DataProvider.Instance().ExecuteReader("Publish_GetItemRelationships",
                childItemId, childItemVersionId, relationshipTypeId, isActive, DateTime.Now)));
        }
    }
}

namespace Engage.Dnn.Publish.Util
{
    public class ItemType
    {
        /// <summary>
        /// The name of the item's current version.
        /// </summary>
        public static string GetItemName(int itemId)
        {
            return DataProvider.Instance().ExecuteScalar("Publish_GetItemName", itemId) as string;
        }
    }
}
