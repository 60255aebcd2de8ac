// Stand-in for the DNNArticle module (third-party, not in this project): the members that
// DordeTra.DNNArticle calls, over the tables and procedures of DNNArticle.SqlDataProvider.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace ZLDNN.Modules.DNNArticle
{
    public enum DisplayType
    {
        Recent
    }

    public class DNNArticleInfo
    {
        public int ItemId = -1;
        public int ModuleId;
        /// <summary>
        /// The article's own (primary) category, -1 for none; CategoryName is its title.
        /// </summary>
        public int CategoryID = -1;
        public string CategoryName;
        public string Title;
        public string Description;
        public string Content;
        public string SEOTitle;
        public string SEOTags;
        public string Tags;
        public int CreatedByUser;
        public DateTime CreatedDate;
        public DateTime UpdateDate;
        public DateTime PublishDate;
        public int Clicks;
        public bool IsApproved;
    }

    public class DNNArticleController
    {
        /// <summary>
        /// The first articles (top; -1: all) of the modules (ids, comma-separated) in the order given,
        /// limited by: the portal (-1: any), the categories (ids, comma-separated; empty: any),
        /// approval (unless showUnapproved), the author (-1: any), the user's own only (mineOnly),
        /// unapproved ones of others hidden from viewerId (hideOthersUnapproved) and the publish
        /// dates (the null date: no limit). A Recent list is one in the order given.
        /// </summary>
        public List<DNNArticleInfo> GetTopArticlesBySQL(int portalId, string moduleIds, string categoryIds, string orderBy, int top, DisplayType displayType, bool showUnapproved,
            int authorId, bool mineOnly, int userId, bool hideOthersUnapproved, int viewerId, DateTime startDate, DateTime endDate)
        {
            string sql = "SELECT a.*, (SELECT c.Title FROM {databaseOwner}{objectQualifier}DNNArticleCategory c WHERE c.ItemID = a.CategoryID) AS CategoryName FROM {databaseOwner}{objectQualifier}DNNArticle a "
                + "WHERE (@p0 = -1 OR a.ModuleID IN (SELECT ModuleID FROM {databaseOwner}{objectQualifier}Modules WHERE PortalID = @p0)) AND ',' || @p1 || ',' LIKE '%,' || a.ModuleID || ',%' "
                + "AND (@p2 = '' OR EXISTS (SELECT 1 FROM {databaseOwner}{objectQualifier}DNNArticleAssignedCategories ac WHERE ac.ArticleID = a.ItemID AND ',' || @p2 || ',' LIKE '%,' || ac.CategoryID || ',%')) "
                + "AND (@p3 = 1 OR a.IsApproved = 1) AND (@p4 = -1 OR a.CreatedByUser = @p4) AND (@p5 = 0 OR a.CreatedByUser = @p6) AND (@p7 = 0 OR a.IsApproved = 1 OR a.CreatedByUser = @p8) "
                + "AND (@p9 IS NULL OR a.PublishDate >= @p9) AND (@p10 IS NULL OR a.PublishDate <= @p10) ORDER BY " + orderBy + " LIMIT @p11";
            object[] values = { portalId, moduleIds, categoryIds ?? string.Empty, showUnapproved, authorId, mineOnly, userId, hideOthersUnapproved, viewerId,
                startDate == Null.NullDate ? null : (object)startDate, endDate == Null.NullDate ? null : (object)endDate, top };
            SqlParameter[] parameters = new SqlParameter[values.Length];
            for (int i = 0; i < values.Length; i++)
            {
                parameters[i] = new SqlParameter("@p" + i, SqlDbType.Variant);
                parameters[i].Value = values[i];
            }
            return CBO.FillCollection<DNNArticleInfo>(DataProvider.Instance().ExecuteSQL(sql, parameters));
        }

        public DNNArticleInfo GetDNNArticle(int moduleId, int itemId)
        {
            return CBO.FillObject<DNNArticleInfo>(DataProvider.Instance().ExecuteReader("DNNArticle_Get", moduleId, itemId));
        }

        public DNNArticleInfo GetDNNArticleByItemID(int itemId)
        {
            return CBO.FillObject<DNNArticleInfo>(DataProvider.Instance().ExecuteReader("DNNArticle_Get", null, itemId));
        }

        public int GetDNNArticleModuleIDByItemID(int itemId)
        {
            return Convert.ToInt32(DataProvider.Instance().ExecuteScalar("DNNArticle_GetModuleID", itemId));
        }

        public int AddDNNArticle(DNNArticleInfo a)
        {
            return Convert.ToInt32(DataProvider.Instance().ExecuteScalar("DNNArticle_Add", a.ModuleId, a.CategoryID, a.Title, a.Description, a.Content, a.SEOTitle, a.SEOTags, a.Tags,
                a.CreatedByUser, a.CreatedDate, a.UpdateDate, a.PublishDate, a.Clicks, a.IsApproved));
        }

        public void UpdateDNNArticle(DNNArticleInfo a)
        {
            DataProvider.Instance().ExecuteNonQuery("DNNArticle_Update", a.ItemId, a.ModuleId, a.CategoryID, a.Title, a.Description, a.Content, a.SEOTitle, a.SEOTags, a.Tags,
                a.UpdateDate, a.PublishDate, a.Clicks, a.IsApproved);
        }

        /// <summary>
        /// Deletes the article with its pages and its category assignments.
        /// </summary>
        public void DeleteDNNArticle(int moduleId, int itemId)
        {
            DataProvider.Instance().ExecuteNonQuery("DNNArticle_Delete", moduleId, itemId);
        }
    }

    /// <summary>
    /// A page of an article, numbered by Page.
    /// </summary>
    public class DNNArticlePageInfo
    {
        public int ItemId = -1;
        public int ArticleID;
        public int Page;
        public string Title;
        public string Content;
    }

    public class DNNArticlePageController
    {
        /// <summary>
        /// The pages of the user's articles in the module, newest first.
        /// </summary>
        public List<DNNArticlePageInfo> GetDNNArticlePageByModule(int moduleId, int userId)
        {
            return CBO.FillCollection<DNNArticlePageInfo>(DataProvider.Instance().ExecuteReader("DNNArticlePage_GetByModule", moduleId, userId));
        }

        public DNNArticlePageInfo GetDNNArticlePage(int itemId)
        {
            return CBO.FillObject<DNNArticlePageInfo>(DataProvider.Instance().ExecuteReader("DNNArticlePage_Get", itemId));
        }

        /// <summary>
        /// The article's highest page number, 0 when it has no page.
        /// </summary>
        public int GetLastPageNumber(int articleId)
        {
            return Convert.ToInt32(DataProvider.Instance().ExecuteScalar("DNNArticlePage_GetLastPageNumber", articleId));
        }

        public int AddDNNArticlePage(DNNArticlePageInfo p)
        {
            return Convert.ToInt32(DataProvider.Instance().ExecuteScalar("DNNArticlePage_Add", p.ArticleID, p.Page, p.Title, p.Content));
        }

        public void UpdateDNNArticlePage(DNNArticlePageInfo p)
        {
            DataProvider.Instance().ExecuteNonQuery("DNNArticlePage_Update", p.ItemId, p.ArticleID, p.Page, p.Title, p.Content);
        }

        public void DeleteDNNArticlePage(int itemId)
        {
            DataProvider.Instance().ExecuteNonQuery("DNNArticlePage_Delete", itemId);
        }
    }

    public class CategoryInfo
    {
        public int ItemID;
        public string Title;
    }

    public class CategoryController
    {
        /// <summary>
        /// The module's categories (only the top-level ones with rootOnly), by view order then
        /// title (byViewOrder), or by title.
        /// </summary>
        public ArrayList GetByModules(int moduleId, bool rootOnly, bool byViewOrder)
        {
            return new ArrayList(CBO.FillCollection<CategoryInfo>(DataProvider.Instance().ExecuteReader("DNNArticleCategory_GetByModules", moduleId, rootOnly, byViewOrder)));
        }
    }

    public class ArticleAssignedCategoriesInfo
    {
        public int ArticleID;
        public int CategoryID;
    }

    public class ArticleAssignedCategoriesController
    {
        public List<CategoryInfo> GetArticleCategoriesByArticleID(int articleId)
        {
            return CBO.FillCollection<CategoryInfo>(DataProvider.Instance().ExecuteReader("DNNArticleAssignedCategories_GetByArticle", articleId));
        }

        public void Delete(int categoryId, int articleId)
        {
            DataProvider.Instance().ExecuteNonQuery("DNNArticleAssignedCategories_Delete", categoryId, articleId);
        }

        /// <summary>
        /// Assigns the category; an article without a category of its own takes it as its own.
        /// </summary>
        public void AddDNNArticleCategories(ArticleAssignedCategoriesInfo info)
        {
            DataProvider.Instance().ExecuteNonQuery("DNNArticleAssignedCategories_Add", info.ArticleID, info.CategoryID);
        }
    }
}
