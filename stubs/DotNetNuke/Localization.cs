// Stand-in for DotNetNuke's localization (DNN, the host program, is not in this project): strings
// read from the resx files in the site.
using System;
using System.Collections.Specialized;
using System.IO;
using System.Xml;

using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Services.Localization
{
    public class Localization
    {
        /// <summary>
        /// The value of key in the resource file (a site path, with or without ".resx"; a
        /// language-specific file first), or null when there is none.
        /// </summary>
        public static string GetString(string key, string resourceFileRoot, string language)
        {
            string path = Path.Combine(Globals.ApplicationMapPath, resourceFileRoot.TrimStart('~', '/'));
            if (path.EndsWith(".resx")) path = path.Substring(0, path.Length - 5);
            foreach (string file in new string[] { path + "." + language + ".resx", path + ".resx" })
            {
                if (string.IsNullOrEmpty(language) && file != path + ".resx") continue;
                if (!File.Exists(file)) continue;
                XmlDocument document = new XmlDocument();
                document.Load(file);
                XmlNode value = document.SelectSingleNode("/root/data[@name='" + key + "']/value");
                if (value == null) value = document.SelectSingleNode("/root/data[@name='" + key + ".Text']/value");
                if (value != null) return value.InnerText;
            }
            return null;
        }

        public static string GetString(string key, string resourceFileRoot)
        {
            return GetString(key, resourceFileRoot, null);
        }

        /// <summary>
        /// The locales of the Languages table, by code.
        /// </summary>
        public static LocaleCollection GetEnabledLocales()
        {
            LocaleCollection locales = new LocaleCollection();
            foreach (Locale locale in CBO.FillCollection<Locale>(DataProvider.Instance().Query("SELECT CultureCode AS Code, CultureName AS Text FROM {databaseOwner}{objectQualifier}Languages ORDER BY CultureCode")))
            {
                locales.Add(locale.Code, locale);
            }
            return locales;
        }
    }

    public class Locale
    {
        public string Code;
        public string Text;
    }

    public class LocaleCollection : NameObjectCollectionBase
    {
        public Locale this[string key]
        {
            get { return (Locale)BaseGet(key); }
        }

        public void Add(string key, Locale value)
        {
            BaseAdd(key, value);
        }
    }
}
