// Stand-in for DotNetNuke's localization (DNN, the host program, is not in this project): strings
// read from the resx files in the site.
using System;
using System.IO;
using System.Xml;

using DotNetNuke.Common;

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
    }
}
