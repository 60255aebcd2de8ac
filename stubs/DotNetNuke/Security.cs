// Stand-in for DotNetNuke's security and roles (DNN, the host program, is not in this project): the
// current user kept in the request, roles read from the Roles table.
using System.Collections;
using System.Web;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Security
{
    public class PortalSecurity
    {
        /// <summary>
        /// Whether the current user (HttpContext.Current.Items["UserInfo"], as the page sets it) is
        /// in one of the ';'-joined roles; a superuser is in every role.
        /// </summary>
        public static bool IsInRoles(string roles)
        {
            UserInfo user = HttpContext.Current.Items["UserInfo"] as UserInfo;
            if (user == null) return false;
            if (user.IsSuperUser) return true;
            foreach (string role in (roles ?? string.Empty).Split(';'))
            {
                if (role.Length > 0 && user.IsInRole(role)) return true;
            }
            return false;
        }
    }
}

namespace DotNetNuke.Security.Roles
{
    public class RoleInfo
    {
        public int RoleID;
        public int PortalID;
        public string RoleName;
    }

    public class RoleController
    {
        public ArrayList GetPortalRoles(int portalId)
        {
            return new ArrayList(CBO.FillCollection<RoleInfo>(DataProvider.Instance().Query("SELECT RoleID, PortalID, RoleName FROM {databaseOwner}{objectQualifier}Roles WHERE PortalID = @p0 ORDER BY RoleName", portalId)));
        }
    }
}
