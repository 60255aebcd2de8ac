using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security;

namespace DordeTra.Host
{
    /// <summary>
    /// Does DNN's module-settings page (ModuleSettings.aspx) for the module in the request: moduleId
    /// (and tabId), user: a user name on portal 0 who may edit the module (sign-in is not rebuilt).
    /// Loads the module definition's Settings control from its path in the site, calls LoadSettings
    /// on each load and UpdateSettings when Update is pressed and the page is valid.
    /// </summary>
    public class ModuleSettingsPage : Page
    {
        protected PlaceHolder phSettings;
        private ModuleSettingsBase settingsControl;

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            PortalSettings portalSettings = new PortalSettings(0);
            Context.Items["PortalSettings"] = portalSettings;
            Context.Items["UserInfo"] = UserController.GetUserByName(0, Request.QueryString["user"]);
            ModuleInfo module = new ModuleController().GetModule(Convert.ToInt32(Request.QueryString["moduleId"]), Convert.ToInt32(Request.QueryString["tabId"] ?? "-1"));
            if (module == null || !PortalSecurity.IsInRoles(portalSettings.AdministratorRoleName + ";" + module.AuthorizedEditRoles))
            {
                Response.StatusCode = 403;
                Response.End();
            }
            settingsControl = (ModuleSettingsBase)LoadControl("~/" + ModuleControlController.GetModuleControlByControlKey("Settings", module.ModuleDefID).ControlSrc);
            settingsControl.ID = "Settings";
            settingsControl.ModuleConfiguration = module;
            phSettings.Controls.Add(settingsControl);
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            settingsControl.LoadSettings();
        }

        protected void cmdUpdate_Click(object sender, EventArgs e)
        {
            if (IsValid) settingsControl.UpdateSettings();
        }
    }
}
