// Stand-in for DotNetNuke's roles (DNN, the host program, is not in this project): read from the
// Roles table.
using System.Collections;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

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
            return new ArrayList(CBO.FillCollection<RoleInfo>(DataProvider.Instance().Query("SELECT * FROM {databaseOwner}{objectQualifier}Roles WHERE PortalID = @p0 ORDER BY RoleName", portalId)));
        }
    }
}
