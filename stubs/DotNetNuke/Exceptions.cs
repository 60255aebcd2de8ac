// Stand-in for DotNetNuke's exception handling (DNN, the host program, is not in this project).
using System;
using System.Web;
using System.Web.UI;

namespace DotNetNuke.Services.Exceptions
{
    public class Exceptions
    {
        /// <summary>
        /// Shows the error in the page, at the end of the module control that failed.
        /// </summary>
        public static void ProcessModuleLoadException(Control ctrl, Exception exc)
        {
            ctrl.Controls.Add(new LiteralControl("<p class=\"NormalRed\">Error: " + HttpUtility.HtmlEncode(exc.Message) + "</p>"));
        }
    }
}
