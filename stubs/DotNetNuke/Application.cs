// Stand-in for DotNetNuke's application information (DNN, the host program, is not in this
// project): the version installed in the Version table.
using System;
using System.Data;

using DotNetNuke.Data;

namespace DotNetNuke.Application
{
    public class DotNetNukeContext
    {
        private static DotNetNukeContext _current = new DotNetNukeContext();

        public static DotNetNukeContext Current
        {
            get { return _current; }
        }

        public Application Application
        {
            get { return new Application(); }
        }
    }

    public class Application
    {
        public Version Version
        {
            get
            {
                using (IDataReader reader = DataProvider.Instance().Query("SELECT Major, Minor, Build FROM {databaseOwner}{objectQualifier}Version"))
                {
                    reader.Read();
                    return new Version((int)reader["Major"], (int)reader["Minor"], (int)reader["Build"]);
                }
            }
        }
    }
}
