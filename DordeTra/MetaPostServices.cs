using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;

using DotNetNuke.Common;
using DotNetNuke.Data;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Services.Localization;

namespace DordeTra
{
    /// <summary>
    /// The helpers that every provider calls.
    /// </summary>
    public class MetaPostServices
    {
        /// <summary>
        /// Where a picture that a client uploads waits, inside the provider's image folder, until
        /// the item that shows it is saved.
        /// </summary>
        public const string PendingFolder = "pending/";

        private static Dictionary<string, string> _TempValues = new Dictionary<string, string>();

        /// <summary>
        /// The provider key is the module definition's friendly name: the module lookups take it
        /// back as the name of the definition.
        /// </summary>
        public static string GetFriendlyNameFromModuleDefinition(string friendlyName)
        {
            return friendlyName;
        }

        /// <summary>
        /// The provider's image folder, relative to the portal's home directory.
        /// </summary>
        public static string GetProviderImageUploadPath(string providerKey)
        {
            return "itcMetaPost/" + FolderName(providerKey) + "/images/";
        }

        public static string GetProviderAttachmentUploadPath(string providerKey)
        {
            return "itcMetaPost/" + FolderName(providerKey) + "/attachments/";
        }

        private static string FolderName(string providerKey)
        {
            return Regex.Replace(providerKey, @"[^\w]", string.Empty);
        }

        public static ModuleInfoStruct[] GetModulesForUser(string providerKey, int userId, int portalId)
        {
            List<ModuleInfoStruct> modules = new List<ModuleInfoStruct>();
            foreach (DnnModuleInfoStruct module in GetEditableModules(providerKey, userId, portalId))
            {
                ModuleInfoStruct info = new ModuleInfoStruct();
                info.ModuleLevelId = module.TabModuleId.ToString();
                info.ModuleName = module.ModuleTitle + " (" + module.TabPath.Replace("//", "/") + ")";
                info.Url = GetRedirectUrl(providerKey, module.TabId);
                modules.Add(info);
            }
            return modules.ToArray();
        }

        /// <summary>
        /// The modules of the provider's definition on the portal that the user may edit: all of
        /// them for a superuser or an administrator, otherwise those whose edit roles hold one of
        /// the user's roles.
        /// </summary>
        public static List<DnnModuleInfoStruct> GetEditableModules(string providerKey, int userId, int portalId)
        {
            List<DnnModuleInfoStruct> modules = new List<DnnModuleInfoStruct>();
            UserInfo user = new UserController().GetUser(portalId, userId);
            if (user == null) return modules;
            string administrators = new PortalSettings(portalId).AdministratorRoleName;
            foreach (ModuleInfo module in new ModuleController().GetModulesByDefinition(portalId, providerKey))
            {
                bool canEdit = user.IsSuperUser || user.IsInRole(administrators);
                foreach (string role in user.Roles)
                {
                    canEdit |= module.AuthorizedEditRoles != null && module.AuthorizedEditRoles.Contains(";" + role + ";");
                }
                if (canEdit) modules.Add(ToStruct(module));
            }
            return modules;
        }

        public static List<DnnModuleInfoStruct> GetModuleInfos(string providerKey, int portalId)
        {
            List<DnnModuleInfoStruct> modules = new List<DnnModuleInfoStruct>();
            foreach (ModuleInfo module in new ModuleController().GetModulesByDefinition(portalId, providerKey))
            {
                modules.Add(ToStruct(module));
            }
            return modules;
        }

        public static DnnModuleInfoStruct GetModuleInfo(int tabModuleId)
        {
            ModuleInfo module = new ModuleController().GetTabModule(tabModuleId);
            return module == null ? new DnnModuleInfoStruct() : ToStruct(module);
        }

        public static int GetModuleIdByTabModuleId(int tabModuleId)
        {
            return GetModuleInfo(tabModuleId).ModuleId;
        }

        private static DnnModuleInfoStruct ToStruct(ModuleInfo module)
        {
            DnnModuleInfoStruct info = new DnnModuleInfoStruct();
            info.ModuleId = module.ModuleID;
            info.TabModuleId = module.TabModuleID;
            info.TabId = module.TabID;
            info.TabPath = module.TabPath;
            info.ModuleTitle = module.ModuleTitle;
            info.CreatedDate = module.CreatedDate;
            return info;
        }

        /// <summary>
        /// Throws unless id is one of the user's modules: a module-level id (the ModuleLevelId that
        /// GetModulesForUser handed out), or a module id, the module of one of them.
        /// </summary>
        public static void AuthorizeUser(AuthorizationType authorizationType, string id, ModuleInfoStruct[] modules)
        {
            foreach (ModuleInfoStruct module in modules)
            {
                string moduleId = module.ModuleLevelId;
                if (authorizationType == AuthorizationType.ModuleId)
                {
                    int tabModuleId;
                    moduleId = int.TryParse(module.ModuleLevelId, out tabModuleId) ? GetModuleIdByTabModuleId(tabModuleId).ToString() : null;
                }
                if (moduleId == id) return;
            }
            throw new MetaPostException("NotAuthorized", "The user is not authorized to work with this module.");
        }

        /// <summary>
        /// Lists the pending pictures that img elements of the item refer to, and points those
        /// references at the provider's image folder, where SaveItemImages puts the pictures.
        /// </summary>
        public static List<string> GetImageListFromItem(ref Item item)
        {
            List<string> images = new List<string>();
            item.Content = TakePendingImages(item.Content, images);
            item.ExtendedContent = TakePendingImages(item.ExtendedContent, images);
            item.Summary = TakePendingImages(item.Summary, images);
            return images;
        }

        private static string TakePendingImages(string html, List<string> images)
        {
            if (string.IsNullOrEmpty(html)) return html;
            return Regex.Replace(html, @"(<img\b[^>]*?\bsrc\s*=\s*[""']?[^""'>]*/images/)" + PendingFolder + @"([^""'/>\s]+)", delegate(Match match)
            {
                if (!images.Contains(match.Groups[2].Value)) images.Add(match.Groups[2].Value);
                return match.Groups[1].Value + match.Groups[2].Value;
            }, RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Moves the item's pending pictures into the provider's image folder.
        /// </summary>
        public static void SaveItemImages(int itemId, List<string> imageNames, string providerKey, PortalSettings portalSettings, int userId)
        {
            string folder = Path.Combine(portalSettings.HomeDirectoryMapPath, GetProviderImageUploadPath(providerKey));
            foreach (string name in imageNames)
            {
                string pending = Path.Combine(folder + PendingFolder, name);
                if (!File.Exists(pending)) continue;
                if (File.Exists(Path.Combine(folder, name))) File.Delete(Path.Combine(folder, name));
                File.Move(pending, Path.Combine(folder, name));
            }
        }

        public static void RefreshCache(ModuleInfo module, ModuleController moduleController)
        {
            moduleController.ClearCache(module.TabID);
        }

        /// <summary>
        /// The string from the resource file for the language, or the default.
        /// </summary>
        public static string GetString(string key, string defaultValue, string resourcePath, string language)
        {
            string value = Localization.GetString(key, resourcePath, language);
            return string.IsNullOrEmpty(value) ? defaultValue : value;
        }

        public static string GetRedirectUrl(string providerKey, int tabId)
        {
            return Globals.NavigateURL(tabId);
        }

        /// <summary>
        /// A style value kept for the user until a later call takes it back.
        /// </summary>
        public static void SetTempStyleValue(int userId, string key, string value)
        {
            lock (_TempValues) _TempValues["style:" + userId + ":" + key] = value;
        }

        public static string GetTempStyleValue(int userId, string key)
        {
            string value;
            lock (_TempValues) return _TempValues.TryGetValue("style:" + userId + ":" + key, out value) ? value : null;
        }

        /// <summary>
        /// The page where the provider's newest post shows, kept for the web service's style
        /// detection.
        /// </summary>
        public static void SetTempInstallUrl(string providerKey, string url)
        {
            lock (_TempValues) _TempValues["install:" + providerKey] = url;
        }

        public static string GetTempInstallUrl(string providerKey)
        {
            string value;
            lock (_TempValues) return _TempValues.TryGetValue("install:" + providerKey, out value) ? value : null;
        }

        public static bool ContainsHtml(string text)
        {
            return !string.IsNullOrEmpty(text) && Regex.IsMatch(text, @"<[a-zA-Z/!][^>]*>");
        }

        /// <summary>
        /// DNN's version as major + minor / 100: 7.0 for DNN 7.0.
        /// </summary>
        public static decimal GetDnnVersion()
        {
            Version version = DotNetNuke.Application.DotNetNukeContext.Current.Application.Version;
            return version.Major + version.Minor / 100m;
        }

        public static string DatabaseOwner
        {
            get { return DataProvider.Instance().DatabaseOwner; }
        }

        public static string ObjectQualifier
        {
            get { return DataProvider.Instance().ObjectQualifier; }
        }
    }
}
