/*
 * Sets up the site's database on first start and serves the publishing web service, one
 * IPublishable call per request. Global runs the configured install scripts only when
 * App_Data/site.db is absent. PublishHandler takes the provider type from the assembly named in
 * the request, puts portal 0's settings and the named user into HttpContext.Items for the code it
 * calls, and dispatches on the method parameter. It writes the result as plain text through Print,
 * followed by any install URL the call stored. ReadItem and ReadCategories turn request fields
 * into the Item and ItemCategory values that some methods take.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Reflection;
using System.Text;
using System.Web;

using DordeTra;
using DotNetNuke.Data;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;

namespace DordeTra.Host
{
    /// <summary>
    /// The site's start: on the first start, installs the database the way DNN installs itself and
    /// its modules, by running the install scripts in order.
    /// </summary>
    public class Global : HttpApplication
    {
        protected void Application_Start(object sender, EventArgs e)
        {
            string database = Server.MapPath("~/App_Data/site.db");
            // An existing database file counts as a finished install, so later starts run no
            // script. Once the file is removed, the next start runs them all again.
            if (File.Exists(database)) return;
            Directory.CreateDirectory(Path.GetDirectoryName(database));
            // InstallScripts is a semicolon-separated list of paths relative to the site root, run
            // one after another in the listed order. Entries are trimmed and blank ones skipped,
            // so "a.sql; ;b.sql;" runs a.sql then b.sql.
            foreach (string script in ConfigurationManager.AppSettings["InstallScripts"].Split(';'))
            {
                if (script.Trim().Length == 0) continue;
                DataProvider.Instance().ExecuteScript(File.ReadAllText(Path.Combine(Server.MapPath("~/"), script.Trim())));
            }
        }
    }

    /// <summary>
    /// Does the publishing web service's part: one request becomes one IPublishable call, whose
    /// result is printed as plain text, one field a line.
    /// provider: the part's assembly name; user: a user name on portal 0 (sign-in is not rebuilt);
    /// method: the IPublishable method, or upload for a picture (the file in the form's "file");
    /// moduleLevelId, itemId, count, requestType, itemType; the Item fields by their names;
    /// CategoryId and CategoryName (repeated, the first primary) for SetItemCategories;
    /// Name, ParentId and Description for NewCategory.
    /// </summary>
    public class PublishHandler : IHttpHandler
    {
        /// <summary>
        /// True fits because the handler keeps nothing in fields; all request state lives in the
        /// locals of ProcessRequest.
        /// </summary>
        public bool IsReusable
        {
            get { return true; }
        }

        public void ProcessRequest(HttpContext context)
        {
            HttpRequest request = context.Request;
            context.Response.ContentType = "text/plain";
            IPublishable provider = null;
            // Every concrete type in the named assembly that implements IPublishable is created in
            // turn, and the last one found is the one used.
            foreach (Type type in Assembly.Load(request["provider"]).GetTypes())
            {
                if (typeof(IPublishable).IsAssignableFrom(type) && !type.IsAbstract) provider = (IPublishable)Activator.CreateInstance(type);
            }
            // The portal settings and the user go into HttpContext.Items before any provider call,
            // so the provider and the DNN code it calls can find portal 0 and this user there.
            PortalSettings portalSettings = new PortalSettings(0);
            context.Items["PortalSettings"] = portalSettings;
            UserInfo user = UserController.GetUserByName(0, request["user"]);
            // A user name with no account on portal 0 ends the request with 403 before the
            // provider is called.
            if (user == null) throw new HttpException(403, "No user " + request["user"]);
            context.Items["UserInfo"] = user;
            // The provider's temporary install URL is set to null before the call; whatever is
            // stored under the provider key afterwards is printed at the end.
            MetaPostServices.SetTempInstallUrl(provider.ProviderKey, null);
            string moduleLevelId = request["moduleLevelId"];
            string itemId = request["itemId"];
            // Without itemType the item is taken as a Post. A value naming no ItemType member
            // makes Enum.Parse throw, outside the try below.
            ItemType itemType = request["itemType"] == null ? ItemType.Post : (ItemType)Enum.Parse(typeof(ItemType), request["itemType"]);
            object result;
            try
            {
                switch (request["method"])
                {
                    // Path.GetFileName keeps only the file name, dropping any client path. The
                    // file is saved under the portal's home directory in ImageUploadPath plus
                    // PendingFolder, and that folder is created if needed. The result is the
                    // file's absolute URL, built from the request's scheme, host and port and the
                    // same relative path.
                    case "upload":
                        HttpPostedFile file = request.Files["file"];
                        string name = Path.GetFileName(file.FileName);
                        string folder = Path.Combine(portalSettings.HomeDirectoryMapPath, provider.ImageUploadPath + MetaPostServices.PendingFolder);
                        Directory.CreateDirectory(folder);
                        file.SaveAs(Path.Combine(folder, name));
                        result = request.Url.GetLeftPart(UriPartial.Authority) + portalSettings.HomeDirectory + provider.ImageUploadPath + MetaPostServices.PendingFolder + name;
                        break;
                    case "GetModulesForUser":
                        result = provider.GetModulesForUser(user, portalSettings, provider.ProviderKey);
                        break;
                    case "GetRecentItems":
                        // requestType defaults to PostsOnly and count to 10 when the request
                        // leaves them out.
                        RecentItemsRequestType requestType = (RecentItemsRequestType)Enum.Parse(typeof(RecentItemsRequestType), request["requestType"] ?? "PostsOnly");
                        result = provider.GetRecentItems(moduleLevelId, user, portalSettings, Convert.ToInt32(request["count"] ?? "10"), requestType, provider.ProviderKey);
                        break;
                    case "GetItem":
                        result = provider.GetItem(itemId, user, portalSettings, itemType);
                        break;
                    case "NewItem":
                        result = provider.NewItem(moduleLevelId, user, portalSettings, ReadItem(request));
                        break;
                    case "EditItem":
                        result = provider.EditItem(moduleLevelId, user, portalSettings, ReadItem(request));
                        break;
                    case "DeleteItem":
                        result = provider.DeleteItem(itemId, user, portalSettings, itemType);
                        break;
                    case "GetCategories":
                        result = provider.GetCategories(moduleLevelId, user, portalSettings);
                        break;
                    case "SetItemCategories":
                        result = provider.SetItemCategories(itemId, ReadCategories(request), user, portalSettings);
                        break;
                    case "GetItemCategories":
                        result = provider.GetItemCategories(itemId, user, portalSettings);
                        break;
                    case "NewCategory":
                        NewItemCategory category = new NewItemCategory();
                        category.Name = request["Name"];
                        category.ParentId = Convert.ToInt32(request["ParentId"] ?? "0");
                        category.Description = request["Description"];
                        result = provider.NewCategory(moduleLevelId, category, user, portalSettings);
                        break;
                    // An unknown or missing method gives HTTP 400. The catch below handles only
                    // MetaPostException, so this and any other exception propagate to ASP.NET.
                    default:
                        throw new HttpException(400, "Unknown method " + request["method"]);
                }
            }
            catch (MetaPostException exception)
            {
                // A MetaPostException is written as one line with its code and message. The status
                // code is left as it is, and neither a result nor an install URL follows.
                context.Response.Write("MetaPostException " + exception.Code + ": " + exception.Message + "\n");
                return;
            }
            context.Response.Write(Print(result));
            // The page that this call kept for the client to look at.
            string installUrl = MetaPostServices.GetTempInstallUrl(provider.ProviderKey);
            // Written last, after the result's lines, and only when the call stored a URL.
            if (installUrl != null) context.Response.Write("InstallUrl: " + installUrl + "\n");
        }

        /// <summary>
        /// The Item from the request's fields of the same names.
        /// </summary>
        private static Item ReadItem(HttpRequest request)
        {
            // Each public field of Item is filled from the values of the same name in Params
            // (query string, form, cookies and server variables). Fields with no value keep Item's
            // defaults.
            Item item = new Item();
            foreach (FieldInfo field in typeof(Item).GetFields())
            {
                string[] values = request.Params.GetValues(field.Name);
                if (values == null) continue;
                // string[] fields take every repeated value, and object and string fields take the
                // first. Enum fields parse the first by member name, and anything else goes
                // through Convert.ChangeType, so "true" becomes a bool and "42" an int.
                if (field.FieldType == typeof(string[])) field.SetValue(item, values);
                else if (field.FieldType == typeof(object) || field.FieldType == typeof(string)) field.SetValue(item, values[0]);
                else if (field.FieldType.IsEnum) field.SetValue(item, Enum.Parse(field.FieldType, values[0]));
                else field.SetValue(item, Convert.ChangeType(values[0], field.FieldType));
            }
            return item;
        }

        private static ItemCategory[] ReadCategories(HttpRequest request)
        {
            // The CategoryId values set the count, and without any CategoryName every name is
            // null. For CategoryId=3&CategoryId=7&CategoryName=A&CategoryName=B the result is {3,
            // A, primary} then {7, B}; extra names are ignored.
            string[] ids = request.Params.GetValues("CategoryId") ?? new string[0];
            string[] names = request.Params.GetValues("CategoryName") ?? new string[ids.Length];
            ItemCategory[] categories = new ItemCategory[ids.Length];
            for (int i = 0; i < ids.Length; i++)
            {
                categories[i].CategoryId = ids[i];
                categories[i].CategoryName = names[i];
                categories[i].IsPrimary = i == 0;
            }
            return categories;
        }

        /// <summary>
        /// A value a line; an object's public fields and properties as "Name: value", a list's
        /// entries one after another, each after a "--" line.
        /// </summary>
        private static string Print(object result)
        {
            StringBuilder text = new StringBuilder();
            // null prints as "(null)". Strings are tested before IEnumerable because a string is
            // itself enumerable and would otherwise print one character per entry.
            if (result == null) return "(null)\n";
            if (result is string || result.GetType().IsPrimitive) return result + "\n";
            if (result is IEnumerable)
            {
                // Each entry is printed recursively after its own "--" line. An empty list
                // therefore prints nothing, and a list of lists nests its separators.
                foreach (object entry in (IEnumerable)result)
                {
                    text.Append("--\n").Append(Print(entry));
                }
                return text.ToString();
            }
            // Only public instance fields and non-indexed properties are printed; methods, events,
            // indexers and other members hit the continue.
            foreach (MemberInfo member in result.GetType().GetMembers(BindingFlags.Public | BindingFlags.Instance))
            {
                object value;
                if (member is FieldInfo) value = ((FieldInfo)member).GetValue(result);
                else if (member is PropertyInfo && ((PropertyInfo)member).GetIndexParameters().Length == 0) value = ((PropertyInfo)member).GetValue(result, null);
                else continue;
                // string[] values are joined with " | ". Any other value is written through
                // ToString without recursion, and a null value leaves just "Name: ".
                if (value is string[]) value = string.Join(" | ", (string[])value);
                text.Append(member.Name).Append(": ").Append(value).Append("\n");
            }
            return text.ToString();
        }
    }
}
