// Stand-in for DotNetNuke's users (DNN, the host program, is not in this project): read from the
// Users, UserPortals, UserRoles and Roles tables.
using System;
using System.Collections.Generic;
using System.Data;
using System.Web;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Users
{
    public class UserInfo
    {
        public int UserID = Null.NullInteger;
        public int PortalID;
        public string Username;
        public string FirstName;
        public string LastName;
        public string DisplayName;
        public string Email;
        public bool IsSuperUser;
        public string[] Roles = new string[0];

        /// <summary>
        /// A superuser is in every role.
        /// </summary>
        public bool IsInRole(string role)
        {
            return IsSuperUser || Array.IndexOf(Roles, role) >= 0;
        }
    }

    public class UserController
    {
        private const string UserSql = "SELECT u.UserID, @p0 AS PortalID, u.Username, u.FirstName, u.LastName, u.DisplayName, u.Email, u.IsSuperUser FROM {databaseOwner}{objectQualifier}Users u "
            + "WHERE u.IsDeleted = 0 AND (u.IsSuperUser = 1 OR EXISTS (SELECT 1 FROM {databaseOwner}{objectQualifier}UserPortals up WHERE up.UserId = u.UserID AND up.PortalId = @p0)) AND ";

        public UserInfo GetUser(int portalId, int userId)
        {
            return GetUser(portalId, userId, false);
        }

        /// <summary>
        /// The isHydrated flag is ignored here: each user comes back with its roles of that portal
        /// and nothing more, whereas DotNetNuke uses the flag to decide whether to fill in the
        /// user's membership details.
        /// </summary>
        public static UserInfo GetUser(int portalId, int userId, bool isHydrated)
        {
            return Load(CBO.FillObject<UserInfo>(DataProvider.Instance().Query(UserSql + "u.UserID = @p1", portalId, userId)));
        }

        public static UserInfo GetUserByName(int portalId, string username)
        {
            return Load(CBO.FillObject<UserInfo>(DataProvider.Instance().Query(UserSql + "u.Username = @p1 COLLATE NOCASE", portalId, username)));
        }

        /// <summary>
        /// The request's user (HttpContext.Current.Items["UserInfo"], as the host sets it), else an
        /// anonymous one.
        /// </summary>
        public static UserInfo GetCurrentUserInfo()
        {
            UserInfo user = HttpContext.Current == null ? null : HttpContext.Current.Items["UserInfo"] as UserInfo;
            return user ?? new UserInfo();
        }

        private static UserInfo Load(UserInfo user)
        {
            if (user == null) return null;
            List<string> roles = new List<string>();
            using (IDataReader reader = DataProvider.Instance().Query("SELECT r.RoleName FROM {databaseOwner}{objectQualifier}UserRoles ur JOIN {databaseOwner}{objectQualifier}Roles r ON r.RoleID = ur.RoleID WHERE ur.UserID = @p0 AND r.PortalID = @p1", user.UserID, user.PortalID))
            {
                while (reader.Read()) roles.Add(reader.GetString(0));
            }
            user.Roles = roles.ToArray();
            return user;
        }
    }
}
