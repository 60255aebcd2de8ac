/*
 * Reads the installed version of a module definition in a portal and compares it with dotted
 * version strings. ControllerFactory uses it to choose a controller.
 */
using System;
using DotNetNuke.Entities.Modules;

namespace MetaPostProvider.Announcements
{
    public class ModuleVersion : IComparable
    {
        private string _ModuleName;
        private Version _CurrentVersion;

        public Version CurrentVersion
        {
            get { return _CurrentVersion; }
        }

        /// <param name="FriendlyName">Module names available from MetaPostServices.GetModuleNamesList</param>
        public ModuleVersion(int portalId, string FriendlyName)
        {
            ModuleController oController = new ModuleController();
            ModuleInfo module = oController.GetModuleByDefinition(portalId, FriendlyName);

            DotNetNuke.Entities.Modules.DesktopModuleController desktopController = new DesktopModuleController();
            DesktopModuleInfo desktopModule = (module == null) ? null : desktopController.GetDesktopModule(module.DesktopModuleID);

            if (desktopModule == null)
            {
                throw new DordeTra.MetaPostException("UnknownModuleName", "ModuleVersion cannot find the requested module (ModuleName value is unknown).");
            }
            this._CurrentVersion = new Version(desktopModule.Version);
            this._ModuleName = FriendlyName;
        }

        public int CompareTo(object obj)
        {
            // Version.CompareTo(object) throws ArgumentException when obj is not a Version, and it
            // returns a positive value for null.
            return this.CurrentVersion.CompareTo(obj);
        }

        public int CompareTo(string obj)
        {
            // Leading zeros parse away, so "03.03.05" becomes 3.3.5. A missing component counts as
            // lower than zero, so 3.3 sorts before 3.3.0.
            return this.CurrentVersion.CompareTo(new Version(obj));
        }

        public bool IsVersionOlderThan(string otherVersion)
        {
            return (this.CompareTo(otherVersion) == -1 ? true : false); 
        }

        public bool IsVersionEqualOrNewerThan(string otherVersion)
        {
            // With version 3.4.0 installed, "03.03.05" compares as positive, so this returns true.
            return (this.CompareTo(otherVersion) >= 0 ? true : false);
        }

        public bool IsVersionEqualTo(string otherVersion)
        {
            return (this.CompareTo(otherVersion) == 0 ? true : false);
        }
    }
}
