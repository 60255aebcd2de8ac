// Stand-in for DotNetNuke's modules (DNN, the host program, is not in this project): read from the
// DesktopModules, ModuleDefinitions, ModuleControls, Modules, TabModules, Tabs, ModulePermission
// and ModuleSettings tables.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Modules
{
    /// <summary>
    /// A module as it stands on one page (one tab module).
    /// </summary>
    public class ModuleInfo : DotNetNuke.Entities.Content.ContentItem
    {
        public int ModuleID = Null.NullInteger;
        public int TabModuleID = Null.NullInteger;
        public int PortalID;
        public int ModuleDefID;
        public int DesktopModuleID;
        public string ModuleTitle;
        public string FriendlyName;
        public string TabPath;
        public DateTime CreatedDate;
        /// <summary>
        /// The names of the roles with the module's EDIT permission, ';'-joined.
        /// </summary>
        public string AuthorizedEditRoles;
        /// <summary>
        /// The module definition's view control (the one without a control key).
        /// </summary>
        public string ControlSrc;
        public bool IsDeleted;
    }

    public class DesktopModuleInfo
    {
        public int DesktopModuleID;
        public string ModuleName;
        public string FriendlyName;
        public string Version;
    }

    public class ModuleController
    {
        private const string ModuleSql = "SELECT m.ModuleID, tm.TabID, tm.TabModuleID, m.PortalID, m.ModuleDefID, md.DesktopModuleID, tm.ModuleTitle, md.FriendlyName, t.TabPath, m.CreatedOnDate AS CreatedDate, "
            + "(SELECT COALESCE(';' || group_concat(r.RoleName, ';') || ';', '') FROM {databaseOwner}{objectQualifier}ModulePermission mp JOIN {databaseOwner}{objectQualifier}Roles r ON r.RoleID = mp.RoleID WHERE mp.ModuleID = m.ModuleID AND mp.PermissionKey = 'EDIT') AS AuthorizedEditRoles "
            + ", (SELECT mc.ControlSrc FROM {databaseOwner}{objectQualifier}ModuleControls mc WHERE mc.ModuleDefID = m.ModuleDefID AND IFNULL(mc.ControlKey, '') = '') AS ControlSrc "
            + "FROM {databaseOwner}{objectQualifier}Modules m JOIN {databaseOwner}{objectQualifier}TabModules tm ON tm.ModuleID = m.ModuleID "
            + "JOIN {databaseOwner}{objectQualifier}Tabs t ON t.TabID = tm.TabID JOIN {databaseOwner}{objectQualifier}ModuleDefinitions md ON md.ModuleDefID = m.ModuleDefID "
            + "WHERE m.IsDeleted = 0 AND tm.IsDeleted = 0 AND t.IsDeleted = 0 AND ";

        /// <summary>
        /// With a null tab id, the module on the first page that holds it.
        /// </summary>
        public ModuleInfo GetModule(int moduleID, int tabID)
        {
            return CBO.FillObject<ModuleInfo>(DataProvider.Instance().Query(ModuleSql + "m.ModuleID = @p0 AND (@p1 = -1 OR tm.TabID = @p1) ORDER BY tm.TabModuleID", moduleID, tabID));
        }

        public ModuleInfo GetModule(int moduleID, int tabID, bool ignoreCache)
        {
            return GetModule(moduleID, tabID);
        }

        public ModuleInfo GetTabModule(int tabModuleID)
        {
            return CBO.FillObject<ModuleInfo>(DataProvider.Instance().Query(ModuleSql + "tm.TabModuleID = @p0", tabModuleID));
        }

        /// <summary>
        /// The first module of that definition on the portal.
        /// </summary>
        public ModuleInfo GetModuleByDefinition(int portalId, string friendlyName)
        {
            return CBO.FillObject<ModuleInfo>(DataProvider.Instance().Query(ModuleSql + "m.PortalID = @p0 AND md.FriendlyName = @p1 ORDER BY tm.TabModuleID", portalId, friendlyName));
        }

        /// <summary>
        /// Every module of that definition on the portal, once for each page that holds it.
        /// </summary>
        public ArrayList GetModulesByDefinition(int portalId, string friendlyName)
        {
            return new ArrayList(CBO.FillCollection<ModuleInfo>(DataProvider.Instance().Query(ModuleSql + "m.PortalID = @p0 AND md.FriendlyName = @p1 ORDER BY tm.TabModuleID", portalId, friendlyName)));
        }

        /// <summary>
        /// Saves the module's title on the pages that hold it.
        /// </summary>
        public void UpdateModule(ModuleInfo module)
        {
            DataProvider.Instance().Query("UPDATE {databaseOwner}{objectQualifier}TabModules SET ModuleTitle = @p1 WHERE ModuleID = @p0", module.ModuleID, module.ModuleTitle).Close();
        }

        public Hashtable GetModuleSettings(int moduleId)
        {
            return ReadSettings("SELECT SettingName, SettingValue FROM {databaseOwner}{objectQualifier}ModuleSettings WHERE ModuleID = @p0", moduleId);
        }

        public void UpdateModuleSetting(int moduleId, string settingName, string settingValue)
        {
            DataProvider.Instance().Query("DELETE FROM {databaseOwner}{objectQualifier}ModuleSettings WHERE ModuleID = @p0 AND SettingName = @p1; "
                + "INSERT INTO {databaseOwner}{objectQualifier}ModuleSettings (ModuleID, SettingName, SettingValue) VALUES (@p0, @p1, @p2)", moduleId, settingName, settingValue).Close();
        }

        public Hashtable GetTabModuleSettings(int tabModuleId)
        {
            return ReadSettings("SELECT SettingName, SettingValue FROM {databaseOwner}{objectQualifier}TabModuleSettings WHERE TabModuleID = @p0", tabModuleId);
        }

        public void UpdateTabModuleSetting(int tabModuleId, string settingName, string settingValue)
        {
            DataProvider.Instance().Query("DELETE FROM {databaseOwner}{objectQualifier}TabModuleSettings WHERE TabModuleID = @p0 AND SettingName = @p1; "
                + "INSERT INTO {databaseOwner}{objectQualifier}TabModuleSettings (TabModuleID, SettingName, SettingValue) VALUES (@p0, @p1, @p2)", tabModuleId, settingName, settingValue).Close();
        }

        /// <summary>
        /// The modules on the page, by module id.
        /// </summary>
        public Dictionary<int, ModuleInfo> GetTabModules(int tabId)
        {
            Dictionary<int, ModuleInfo> modules = new Dictionary<int, ModuleInfo>();
            foreach (ModuleInfo module in CBO.FillCollection<ModuleInfo>(DataProvider.Instance().Query(ModuleSql + "tm.TabID = @p0 ORDER BY tm.TabModuleID", tabId)))
            {
                modules[module.ModuleID] = module;
            }
            return modules;
        }

        private static Hashtable ReadSettings(string sql, int id)
        {
            Hashtable settings = new Hashtable();
            using (IDataReader reader = DataProvider.Instance().Query(sql, id))
            {
                while (reader.Read()) settings[reader.GetString(0)] = reader.IsDBNull(1) ? string.Empty : reader.GetString(1);
            }
            return settings;
        }

        /// <summary>
        /// The stand-in keeps no cache: every read goes to the tables.
        /// </summary>
        public void ClearCache(int tabId)
        {
        }
    }

    public class DesktopModuleController
    {
        public DesktopModuleInfo GetDesktopModule(int desktopModuleId)
        {
            return CBO.FillObject<DesktopModuleInfo>(DataProvider.Instance().Query("SELECT * FROM {databaseOwner}{objectQualifier}DesktopModules WHERE DesktopModuleID = @p0", desktopModuleId));
        }

        public DesktopModuleInfo GetDesktopModuleByModuleName(string moduleName)
        {
            return CBO.FillObject<DesktopModuleInfo>(DataProvider.Instance().Query("SELECT * FROM {databaseOwner}{objectQualifier}DesktopModules WHERE ModuleName = @p0", moduleName));
        }
    }

    /// <summary>
    /// One of a module definition's controls (ControlKey "Settings": its module-settings control).
    /// </summary>
    public class ModuleControlInfo
    {
        public int ModuleControlID;
        public int ModuleDefID;
        public string ControlKey;
        public string ControlSrc;
    }

    public class ModuleControlController
    {
        public static ModuleControlInfo GetModuleControlByControlKey(string controlKey, int moduleDefID)
        {
            return CBO.FillObject<ModuleControlInfo>(DataProvider.Instance().Query("SELECT * FROM {databaseOwner}{objectQualifier}ModuleControls WHERE ControlKey = @p0 AND ModuleDefID = @p1", controlKey, moduleDefID));
        }
    }

    /// <summary>
    /// A module's user control: the page that loads it sets ModuleConfiguration, the module it
    /// shows; the current portal is the request's (HttpContext.Current.Items["PortalSettings"]).
    /// </summary>
    public class PortalModuleBase : System.Web.UI.UserControl
    {
        private Hashtable _settings;
        private string _localResourceFile;

        public ModuleInfo ModuleConfiguration { get; set; }

        public int ModuleId
        {
            get { return ModuleConfiguration.ModuleID; }
        }

        public int TabModuleId
        {
            get { return ModuleConfiguration.TabModuleID; }
        }

        public int PortalId
        {
            get { return PortalSettings.PortalId; }
        }

        public DotNetNuke.Entities.Portals.PortalSettings PortalSettings
        {
            get { return (DotNetNuke.Entities.Portals.PortalSettings)System.Web.HttpContext.Current.Items["PortalSettings"]; }
        }

        /// <summary>
        /// The module settings, with the tab-module settings over them; read once.
        /// </summary>
        public Hashtable Settings
        {
            get
            {
                if (_settings == null)
                {
                    ModuleController controller = new ModuleController();
                    _settings = controller.GetModuleSettings(ModuleId);
                    foreach (DictionaryEntry setting in controller.GetTabModuleSettings(TabModuleId))
                    {
                        _settings[setting.Key] = setting.Value;
                    }
                }
                return _settings;
            }
        }

        /// <summary>
        /// By default App_LocalResources/(the control's file name) beside the control's file.
        /// </summary>
        public string LocalResourceFile
        {
            get { return _localResourceFile ?? TemplateSourceDirectory + "/App_LocalResources/" + System.IO.Path.GetFileName(AppRelativeVirtualPath); }
            set { _localResourceFile = value; }
        }
    }

    /// <summary>
    /// A module-settings control: the module-settings page calls LoadSettings on each load and
    /// UpdateSettings when Update is pressed.
    /// </summary>
    public class ModuleSettingsBase : PortalModuleBase
    {
        public virtual void LoadSettings()
        {
        }

        public virtual void UpdateSettings()
        {
        }
    }
}
