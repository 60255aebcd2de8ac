// Stand-in for the DNN Help module (third-party, not in this project): the members that
// DordeTra.Help calls, over the Help tables of Help.SqlDataProvider.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Modules.Help
{
    public class TutorialInfo
    {
        public int TutorialID = Null.NullInteger;
        public int ModuleID;
        public string Title;
        public string ShortDesc;
        public string Description;
        public DateTime LastUpdated;
    }

    public class CategoryInfo
    {
        public int CategoryID;
        public int ModuleID;
        public int Parent;
        public string Name;
        public string Description;
        public int ViewOrder;
        public bool Visible;
    }

    public class CategoryInfoCollection : List<CategoryInfo>
    {
    }

    public class HelpController
    {
        /// <summary>
        /// The module's tutorials, last updated first.
        /// </summary>
        public ArrayList GetByModules(int moduleId)
        {
            return new ArrayList(CBO.FillCollection<TutorialInfo>(DataProvider.Instance().ExecuteReader("Help_GetTutorials", moduleId)));
        }

        public TutorialInfo Get(int tutorialId)
        {
            return CBO.FillObject<TutorialInfo>(DataProvider.Instance().ExecuteReader("Help_GetTutorial", tutorialId));
        }

        /// <summary>
        /// Returns the new tutorial's id.
        /// </summary>
        public int Add(TutorialInfo tutorial)
        {
            return Convert.ToInt32(DataProvider.Instance().ExecuteScalar("Help_AddTutorial", tutorial.ModuleID, tutorial.Title, tutorial.ShortDesc, tutorial.Description, tutorial.LastUpdated));
        }

        public void Update(TutorialInfo tutorial)
        {
            DataProvider.Instance().ExecuteNonQuery("Help_UpdateTutorial", tutorial.TutorialID, tutorial.Title, tutorial.ShortDesc, tutorial.Description, tutorial.LastUpdated);
        }

        public void Delete(int tutorialId)
        {
            DataProvider.Instance().ExecuteNonQuery("Help_DeleteTutorial", tutorialId);
        }

        /// <summary>
        /// The ids of the categories the tutorial is filed under.
        /// </summary>
        public int[] TutorialCategoryList(int tutorialId)
        {
            List<int> ids = new List<int>();
            using (IDataReader reader = DataProvider.Instance().ExecuteReader("Help_TutorialCategoryList", tutorialId))
            {
                while (reader.Read()) ids.Add(reader.GetInt32(0));
            }
            return ids.ToArray();
        }

        public void TutorialAddToCategory(int tutorialId, int categoryId, int viewOrder)
        {
            DataProvider.Instance().ExecuteNonQuery("Help_TutorialAddToCategory", tutorialId, categoryId, viewOrder);
        }

        public void TutorialDeleteCategory(int tutorialId, int categoryId)
        {
            DataProvider.Instance().ExecuteNonQuery("Help_TutorialDeleteCategory", tutorialId, categoryId);
        }

        /// <summary>
        /// The highest view order of the tutorials in the category, 0 for an empty one.
        /// </summary>
        public int GetMaximumTutorialCategoryViewOrder(int categoryId)
        {
            return Convert.ToInt32(DataProvider.Instance().ExecuteScalar("Help_GetMaximumTutorialCategoryViewOrder", categoryId));
        }
    }

    public class CategoryController
    {
        /// <summary>
        /// The Category module's visible categories, in view order.
        /// </summary>
        public CategoryInfoCollection CategoryListActive(int moduleId)
        {
            CategoryInfoCollection categories = new CategoryInfoCollection();
            categories.AddRange(CBO.FillCollection<CategoryInfo>(DataProvider.Instance().ExecuteReader("Help_CategoryListActive", moduleId)));
            return categories;
        }

        public CategoryInfo CategoryGet(int categoryId)
        {
            return CBO.FillObject<CategoryInfo>(DataProvider.Instance().ExecuteReader("Help_CategoryGet", categoryId));
        }
    }
}
