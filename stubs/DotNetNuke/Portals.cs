// Stand-in for DotNetNuke's portals (DNN, the host program, is not in this project): read from the
// Portals and Roles tables.
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Web;

using DotNetNuke.Common;
using DotNetNuke.Data;
using DotNetNuke.Entities.Modules;

namespace DotNetNuke.Entities.Portals
{
    public class PortalSettings
    {
        public int PortalId;
        public string PortalName;
        public int HomeTabId;
        public int AdministratorId;
        public int AdministratorRoleId;
        public string AdministratorRoleName;
        public int RegisteredRoleId;
        public string DefaultLanguage;
        /// <summary>
        /// The portal's home directory as a URL path, ending with a slash.
        /// </summary>
        public string HomeDirectory;

        public PortalSettings(int portalId)
        {
            using (IDataReader reader = DataProvider.Instance().Query("SELECT p.*, r.RoleName FROM {databaseOwner}{objectQualifier}Portals p LEFT JOIN {databaseOwner}{objectQualifier}Roles r ON r.RoleID = p.AdministratorRoleId WHERE p.PortalID = @p0", portalId))
            {
                if (!reader.Read()) throw new ArgumentException("No portal " + portalId);
                PortalId = portalId;
                PortalName = (string)reader["PortalName"];
                HomeTabId = (int)reader["HomeTabId"];
                AdministratorId = (int)reader["AdministratorId"];
                AdministratorRoleId = (int)reader["AdministratorRoleId"];
                AdministratorRoleName = reader["RoleName"] as string;
                RegisteredRoleId = (int)reader["RegisteredRoleId"];
                DefaultLanguage = (string)reader["DefaultLanguage"];
                HomeDirectory = Globals.ApplicationPath + "/" + ((string)reader["HomeDirectory"]).Trim('/') + "/";
            }
        }

        /// <summary>
        /// The portal's e-mail address: its administrator's.
        /// </summary>
        public string Email
        {
            get { return new DotNetNuke.Entities.Users.UserController().GetUser(PortalId, AdministratorId).Email; }
        }

        public static Hashtable GetModuleSettings(int moduleId)
        {
            return new ModuleController().GetModuleSettings(moduleId);
        }

        /// <summary>
        /// The home directory on disk, ending with a separator.
        /// </summary>
        public string HomeDirectoryMapPath
        {
            get { return Path.Combine(Globals.ApplicationMapPath, HomeDirectory.Substring(Globals.ApplicationPath.Length + 1).Replace('/', Path.DirectorySeparatorChar)); }
        }
    }

    public class PortalController
    {
        /// <summary>
        /// The portal's settings from the PortalSettings table.
        /// </summary>
        public static System.Collections.Generic.Dictionary<string, string> GetPortalSettingsDictionary(int portalId)
        {
            System.Collections.Generic.Dictionary<string, string> settings = new System.Collections.Generic.Dictionary<string, string>();
            // The settings are read from the table on each call, whereas DotNetNuke serves this
            // dictionary from its data cache.
            using (IDataReader reader = DataProvider.Instance().Query("SELECT SettingName, SettingValue FROM {databaseOwner}{objectQualifier}PortalSettings WHERE PortalID = @p0", portalId))
            {
                while (reader.Read()) settings[reader.GetString(0)] = reader.IsDBNull(1) ? string.Empty : reader.GetString(1);
            }
            return settings;
        }
    }
}
