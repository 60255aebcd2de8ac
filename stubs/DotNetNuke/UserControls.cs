// Stand-in for DotNetNuke's field label and section head (DNN, the host program, is not in this
// project); the site's controls/LabelControl.ascx and controls/SectionHeadControl.ascx inherit them.
using System.Web;
using System.Web.UI;

using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Localization;

namespace DotNetNuke.UI.UserControls
{
    /// <summary>
    /// A field's caption: "(ResourceKey or ID).Text" from the module's resource file, else Text.
    /// </summary>
    public class LabelControl : UserControl
    {
        public string ResourceKey { get; set; }
        public string ControlName { get; set; }
        public string Text { get; set; }

        protected override void Render(HtmlTextWriter writer)
        {
            Control field = ControlName == null ? null : NamingContainer.FindControl(ControlName);
            writer.Write("<label" + (field == null ? "" : " for=\"" + field.ClientID + "\"") + ">" + HttpUtility.HtmlEncode(Localize(this, ResourceKey ?? ID, Text)) + "</label>");
        }

        internal static string Localize(Control control, string key, string text)
        {
            while (control != null && !(control is PortalModuleBase)) control = control.Parent;
            return (control == null ? null : Localization.GetString(key + ".Text", ((PortalModuleBase)control).LocalResourceFile)) ?? text;
        }
    }

    /// <summary>
    /// The heading of a section (Section: the table under it, which DNN folds; here always shown).
    /// </summary>
    public class SectionHeadControl : UserControl
    {
        public string ResourceKey { get; set; }
        public string Section { get; set; }
        public string Text { get; set; }

        protected override void Render(HtmlTextWriter writer)
        {
            writer.Write("<h3>" + HttpUtility.HtmlEncode(LabelControl.Localize(this, ResourceKey ?? ID, Text)) + "</h3>");
        }
    }
}
