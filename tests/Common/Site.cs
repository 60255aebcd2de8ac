using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Web;

using DotNetNuke.Data;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace DordeTra.Tests
{
    /// <summary>
    /// A fresh site for each test: the database made by the install scripts (DNN's, then those
    /// given: module stand-ins and the part's own), and a request as the web service has one.
    /// </summary>
    public class Site
    {
        public static readonly string Root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."));

        public PortalSettings PortalSettings;

        public Site(params string[] scripts)
        {
            Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory);
            File.Delete("test-site.db");
            File.Delete("test-site.db-wal");
            File.Delete("test-site.db-shm");
            if (Directory.Exists("Portals")) Directory.Delete("Portals", true);
            DataProvider.Instance().ExecuteScript(File.ReadAllText(Path.Combine(Root, "stubs/DotNetNuke/Install/DotNetNuke.SqlDataProvider")));
            foreach (string script in scripts)
            {
                DataProvider.Instance().ExecuteScript(File.ReadAllText(Path.Combine(Root, script)));
            }
            HttpContext.Current = new HttpContext(new HttpRequest("", "http://localhost/Default.aspx", ""), new HttpResponse(TextWriter.Null));
            PortalSettings = new PortalSettings(0);
        }

        public UserInfo User(string userName)
        {
            return UserController.GetUserByName(0, userName);
        }

        /// <summary>
        /// Runs SQL that makes the test's data, values bound as @p0, @p1, ...; returns the first
        /// column of the first row, if any.
        /// </summary>
        public object Sql(string sql, params object[] values)
        {
            SqlParameter[] parameters = new SqlParameter[values.Length];
            for (int i = 0; i < values.Length; i++)
            {
                parameters[i] = new SqlParameter("@p" + i, SqlDbType.Variant);
                parameters[i].Value = values[i];
            }
            using (IDataReader reader = DataProvider.Instance().ExecuteSQL(sql, parameters))
            {
                return reader.Read() ? reader[0] : null;
            }
        }

        /// <summary>
        /// A new user on portal 0 in the given roles (made when missing).
        /// </summary>
        public UserInfo AddUser(string userName, params string[] roles)
        {
            Sql("INSERT INTO Users (Username, DisplayName, FirstName, LastName, Email) VALUES (@p0, @p0 || ' Display', @p0, 'User', @p0 || '@localhost')", userName);
            Sql("INSERT INTO UserPortals SELECT UserID, 0 FROM Users WHERE Username = @p0", userName);
            foreach (string role in roles)
            {
                Sql("INSERT INTO Roles (PortalID, RoleName) SELECT 0, @p0 WHERE NOT EXISTS (SELECT 1 FROM Roles WHERE RoleName = @p0)", role);
                Sql("INSERT INTO UserRoles (UserID, RoleID) SELECT u.UserID, r.RoleID FROM Users u, Roles r WHERE u.Username = @p0 AND r.RoleName = @p1", userName, role);
            }
            return User(userName);
        }

        /// <summary>
        /// A module of the definition on a page, with EDIT permission for the roles given; returns
        /// its tab module id.
        /// </summary>
        public int AddModule(string definition, int tabId, string title, params string[] editRoles)
        {
            Sql("INSERT INTO Modules (ModuleDefID, PortalID, CreatedOnDate) SELECT ModuleDefID, 0, '2026-01-01 00:00:00' FROM ModuleDefinitions WHERE FriendlyName = @p0", definition);
            Sql("INSERT INTO TabModules (TabID, ModuleID, ModuleTitle) SELECT @p0, MAX(ModuleID), @p1 FROM Modules", tabId, title);
            foreach (string role in editRoles)
            {
                Sql("INSERT INTO ModulePermission (ModuleID, PermissionKey, RoleID) SELECT MAX(ModuleID), 'EDIT', (SELECT RoleID FROM Roles WHERE RoleName = @p0) FROM Modules", role);
            }
            return Convert.ToInt32(Sql("SELECT MAX(TabModuleID) FROM TabModules"));
        }
    }
}
