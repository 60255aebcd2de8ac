// Stand-in for the Magic Content module (third-party, not in this project): the members that
// DordeTra.MagicContent calls, over the pnc_Content table of MagicContent.SqlDataProvider.
using System;
using System.Collections;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace pnc.Publisher.Content
{
	/// <summary>
	/// A module's content for one locale and one role ("GENERIC" for all visitors), kept HTML-encoded.
	/// </summary>
	public class ContentInfo
	{
		public int ItemId;
		public int ModuleId;
		public string Locale;
		public string Role;
		public string Content;
		public DateTime CreatedDate;
	}

	public class ContentController
	{
		public ArrayList GetContentByModule(int moduleId)
		{
			return new ArrayList(CBO.FillCollection<ContentInfo>(DataProvider.Instance().ExecuteReader("pnc_GetContentByModule", moduleId)));
		}

		public ContentInfo GetContentByID(int itemId)
		{
			return CBO.FillObject<ContentInfo>(DataProvider.Instance().ExecuteReader("pnc_GetContent", itemId));
		}

		public void UpdateContent(ContentInfo info)
		{
			DataProvider.Instance().ExecuteNonQuery("pnc_UpdateContent", info.ItemId, info.Content);
		}
	}
}
