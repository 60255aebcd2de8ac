// Stand-in for DotNetNuke's common helpers (DNN, the host program, is not in this project).
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Web;
using System.Web.Hosting;

namespace DotNetNuke.Common
{
    public class Globals
    {
        public static string ApplicationPath
        {
            get { return HostingEnvironment.ApplicationVirtualPath == null ? string.Empty : HostingEnvironment.ApplicationVirtualPath.TrimEnd('/'); }
        }

        public static string ApplicationMapPath
        {
            get { return (HostingEnvironment.ApplicationPhysicalPath ?? AppDomain.CurrentDomain.BaseDirectory).TrimEnd('/', '\\'); }
        }

        public static string NavigateURL(int tabID)
        {
            return NavigateURL(tabID, string.Empty);
        }

        /// <summary>
        /// DNN's NavigateURL goes through its friendly-URL provider when friendly URLs are on; this
        /// stub always builds a plain Default.aspx?tabid=...&amp;ctl=... query URL under
        /// ApplicationPath.
        /// </summary>
        public static string NavigateURL(int tabID, string controlKey, params string[] additionalParameters)
        {
            string url = ApplicationPath + "/Default.aspx?tabid=" + tabID;
            if (!string.IsNullOrEmpty(controlKey)) url += "&ctl=" + controlKey;
            foreach (string parameter in additionalParameters)
            {
                if (!string.IsNullOrEmpty(parameter)) url += "&" + parameter;
            }
            return url.Contains("&language=") ? url : url + LanguageParameter();
        }

        /// <summary>
        /// With more than one locale enabled, DNN's URLs also name the page's language, where the
        /// caller named none: the current culture's, else the current portal's default.
        /// </summary>
        private static string LanguageParameter()
        {
            if (DotNetNuke.Services.Localization.Localization.GetEnabledLocales().Count < 2) return string.Empty;
            string language = System.Threading.Thread.CurrentThread.CurrentCulture.Name;
            DotNetNuke.Entities.Portals.PortalSettings portal = HttpContext.Current == null ? null : HttpContext.Current.Items["PortalSettings"] as DotNetNuke.Entities.Portals.PortalSettings;
            if (language.Length == 0 && portal != null) language = portal.DefaultLanguage;
            return language.Length == 0 ? string.Empty : "&language=" + language;
        }

        /// <summary>
        /// The HTML with each relative src or background path (no scheme, not rooted) made to start
        /// with the upload directory.
        /// </summary>
        public static string ManageUploadDirectory(string strHTML, string strUploadDirectory)
        {
            if (string.IsNullOrEmpty(strHTML)) return strHTML;
            return System.Text.RegularExpressions.Regex.Replace(strHTML, @"(\b(?:src|background)\s*=\s*[""']?)(?![a-z][\w+.-]*:|/|#|[""'])", "$1" + strUploadDirectory, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
        }
    }
}

namespace DotNetNuke.Common.Utilities
{
    public class Null
    {
        public static readonly int NullInteger = -1;
        public static readonly DateTime NullDate = DateTime.MinValue;
        public static readonly string NullString = string.Empty;

        public static bool IsNull(object value)
        {
            return value == null || value is DBNull || value.Equals(NullInteger) || value.Equals(NullDate) || value.Equals(NullString);
        }
    }

    public class HtmlUtils
    {
        /// <summary>
        /// The text without its HTML tags; with retainSpace, each tag leaves a space.
        /// </summary>
        public static string StripTags(string html, bool retainSpace)
        {
            return System.Text.RegularExpressions.Regex.Replace(html ?? string.Empty, "<[^>]*>", retainSpace ? " " : string.Empty);
        }
    }

    /// <summary>
    /// Fills objects from a reader: each column to the public property or field of that name.
    /// </summary>
    public class CBO
    {
        public static T FillObject<T>(IDataReader reader) where T : new()
        {
            using (reader)
            {
                return reader.Read() ? Fill<T>(reader) : default(T);
            }
        }

        public static List<T> FillCollection<T>(IDataReader reader) where T : new()
        {
            List<T> list = new List<T>();
            using (reader)
            {
                while (reader.Read()) list.Add(Fill<T>(reader));
            }
            return list;
        }

        private static T Fill<T>(IDataReader reader) where T : new()
        {
            object target = new T();
            for (int i = 0; i < reader.FieldCount; i++)
            {
                object value = reader.IsDBNull(i) ? null : reader.GetValue(i);
                MemberInfo[] members = typeof(T).GetMember(reader.GetName(i), MemberTypes.Property | MemberTypes.Field, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                foreach (MemberInfo member in members)
                {
                    PropertyInfo property = member as PropertyInfo;
                    FieldInfo field = member as FieldInfo;
                    Type type = property != null ? property.PropertyType : field.FieldType;
                    if (value == null && type.IsValueType) continue;
                    object converted = value == null ? null : Convert.ChangeType(value, Nullable.GetUnderlyingType(type) ?? type);
                    if (property != null && property.CanWrite) property.SetValue(target, converted, null);
                    // DNN's CBO fills only writable properties, but this stub also sets public
                    // fields, which AnnouncementInfo, made only of fields, relies on.
                    if (field != null) field.SetValue(target, converted);
                }
            }
            return (T)target;
        }
    }
}
