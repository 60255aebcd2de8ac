// Stand-in for the DNN FAQs module (third-party, not in this project): the members that
// DordeTra.FAQs calls, over the FAQs and FAQsCategory tables of FAQs.SqlDataProvider.
using System;
using System.Collections;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Modules.FAQs
{
    public class FAQsInfo
    {
        public int ItemId;
        public int ModuleId;
        /// <summary>
        /// Null.NullInteger (-1) for a FAQ without a category.
        /// </summary>
        public int CategoryId = Null.NullInteger;
        /// <summary>
        /// Question and answer are stored as the caller gives them (DordeTra.FAQs stores them
        /// HTML-encoded).
        /// </summary>
        public string Question;
        public string Answer;
        /// <summary>
        /// The creator's user id, as text.
        /// </summary>
        public string CreatedByUser;
        public int ViewCount;
        public DateTime CreatedDate;
        public DateTime DateModified;
    }

    public class CategoryInfo
    {
        public int FaqCategoryId;
        public int ModuleId;
        public string FaqCategoryName;
    }

    public class FAQsController
    {
        /// <summary>
        /// The module's FAQs, newest first; a category id other than 0 keeps that category's only.
        /// </summary>
        public ArrayList ListFAQ(int moduleId, int categoryId)
        {
            return new ArrayList(CBO.FillCollection<FAQsInfo>(DataProvider.Instance().ExecuteReader("FAQsList", moduleId, categoryId)));
        }

        public FAQsInfo GetFAQ(int itemId, int moduleId)
        {
            return CBO.FillObject<FAQsInfo>(DataProvider.Instance().ExecuteReader("FAQsGet", itemId, moduleId));
        }

        /// <summary>
        /// Returns the new FAQ's id.
        /// </summary>
        public int AddFAQ(FAQsInfo faq)
        {
            return Convert.ToInt32(DataProvider.Instance().ExecuteScalar("FAQsAdd", faq.ModuleId, faq.CategoryId, faq.Question, faq.Answer, faq.CreatedByUser, faq.ViewCount, faq.CreatedDate, faq.DateModified));
        }

        /// <summary>
        /// Saves the FAQ's category, question and answer, and its modification date.
        /// </summary>
        public void UpdateFAQ(FAQsInfo faq)
        {
            DataProvider.Instance().ExecuteNonQuery("FAQsUpdate", faq.ItemId, faq.ModuleId, faq.CategoryId, faq.Question, faq.Answer, faq.DateModified);
        }

        public void DeleteFAQ(int itemId, int moduleId)
        {
            DataProvider.Instance().ExecuteNonQuery("FAQsDelete", itemId, moduleId);
        }

        public ArrayList ListCategories(int moduleId)
        {
            return new ArrayList(CBO.FillCollection<CategoryInfo>(DataProvider.Instance().ExecuteReader("FAQsCategoryList", moduleId)));
        }

        public CategoryInfo GetCategory(int faqCategoryId, int moduleId)
        {
            return CBO.FillObject<CategoryInfo>(DataProvider.Instance().ExecuteReader("FAQsCategoryGet", faqCategoryId, moduleId));
        }
    }
}
