/*
 * Selects an Announcements controller class that matches the module version installed in the
 * portal. The controller signatures differ between versions, so each subclass finds its delete and
 * add methods by name through reflection. It then invokes them with the argument list that version
 * expects.
 */
using System;
using System.Web.Security;
using System.Reflection;

using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Modules.Announcements;
using DordeTra;

namespace MetaPostProvider.Announcements
{
    public class ControllerFactory
    {
        /// <summary>
        /// The version branch works like this: 03.04.00 or later gets
        /// AnnouncementsController_4_0_0, 03.03.05 up to below 03.04.00 gets
        /// AnnouncementsController_3_3_5, and anything older throws. For example, "03.03.09" parses
        /// as 3.3.9 and gets the 3.3.5 controller.
        /// </summary>
        public static AnnouncementsController_Proxy CreateController(int portalId, int moduleId)
        {
            AnnouncementsController_Proxy controller = null;
            // A provider instance is created only to read the module definition name.
            // ModuleVersion throws if that definition is not found in the portal.
            ModuleVersion moduleVersion = new ModuleVersion(portalId, new DordeTra.metaPostAnnouncementsProvider().ModuleDefFriendlyString);
            
            if (moduleVersion.IsVersionEqualOrNewerThan("03.03.05"))
            {
                if (moduleVersion.IsVersionEqualOrNewerThan("03.04.00"))
                {
                    controller = new AnnouncementsController_4_0_0(moduleId);
                }
                else
                {
                    controller = new AnnouncementsController_3_3_5();
                }
            }
            else
            {
                throw new MetaPostException("SupportedVersions", "This provider only supports Announcements modules after 03.03.05");
            }

            return controller;
        }

        /// <summary>
        /// This is the base-class proxy that provides an interface to all versions
        /// of the Announcements module.  If differences exist between implementations 
        /// of any method, then the derived class that makes the call will implement
        /// some logic that deals with how the version difference is handled. 
        /// </summary>
        public abstract class AnnouncementsController_Proxy : DotNetNuke.Modules.Announcements.AnnouncementsController
        {
            /// <summary>
            /// Type.GetMethod returns null when no public method has the name, and it throws
            /// AmbiguousMatchException when the name is overloaded.
            /// </summary>
            private MethodInfo _Delete;
            protected MethodInfo _Add;

            protected MethodInfo DeleteProxy
            {
                get { return _Delete; }
            }

            protected MethodInfo AddProxy
            {
                get { return _Add; }
            }

            protected internal AnnouncementsController_Proxy()
            {
                // GetType() returns the runtime subclass, so DeleteAnnouncement is found on the
                // inherited AnnouncementsController. _Add starts as the data provider's
                // AddAnnouncement.
                _Delete = GetType().GetMethod("DeleteAnnouncement");
                _Add = DataProvider.Instance().GetType().GetMethod("AddAnnouncement");
            }

            public abstract void Delete(int ItemID);
            public abstract int Add(AnnouncementInfo objAnnouncement);
        }

        public class AnnouncementsController_4_0_0 : AnnouncementsController_Proxy
        {
            private int _ModuleId;
            
            protected int ModuleId
            {
                get { return _ModuleId; }
            }
            
            protected internal AnnouncementsController_4_0_0(int ModuleId)
                : base()
            {
                // Runs after the base constructor, replacing its AddAnnouncement lookup with the
                // data provider's Add method.
                this._Add = DataProvider.Instance().GetType().GetMethod("Add");
                this._ModuleId = ModuleId;
            }

            public override void Delete(int ItemID)
            {
                // In this version DeleteAnnouncement is invoked with the module id stored at
                // construction as well as the item id.
                DeleteProxy.Invoke(this, new object[] { ModuleId, ItemID });
            }

            public override int Add(AnnouncementInfo objAnnouncement)
            {
                // The argument order must match the data provider's Add parameters, because Invoke
                // throws TargetParameterCountException on a wrong count and ArgumentException on a
                // wrong type. This list adds ImageSource and ExpireDate to the 3.3.5 list.
                return Convert.ToInt32(_Add.Invoke(DataProvider.Instance(), new object[] {
                    objAnnouncement.ModuleId,
                    objAnnouncement.CreatedByUser,
                    objAnnouncement.CreatedDate,
                    objAnnouncement.Title,
                    objAnnouncement.ImageSource,
                    objAnnouncement.Url,
                    objAnnouncement.Description,
                    objAnnouncement.ViewOrder,
                    objAnnouncement.PublishDate,
                    objAnnouncement.ExpireDate }));
            }
        }

        public class AnnouncementsController_3_3_5 : AnnouncementsController_Proxy
        {
            protected internal AnnouncementsController_3_3_5(): base() { }

            public override void Delete(int ItemID)
            {
                // In this version DeleteAnnouncement is invoked with only the item id.
                DeleteProxy.Invoke(this, new object[] { ItemID });
            }

            public override int Add(AnnouncementInfo objAnnouncement)
            {
                // Eight arguments, without ImageSource or ExpireDate, passed to AddAnnouncement;
                // the scalar result is converted to the new item id.
                return Convert.ToInt32(_Add.Invoke(DataProvider.Instance(), new object[] {
                    objAnnouncement.ModuleId,
                    objAnnouncement.CreatedByUser,
                    objAnnouncement.CreatedDate,
                    objAnnouncement.Title,
                    objAnnouncement.Url,
                    objAnnouncement.Description,
                    objAnnouncement.ViewOrder,
                    objAnnouncement.PublishDate }));
            }
        }
    }
}
