// Stand-in for DotNetNuke's host settings (DNN, the host program, is not in this project): the
// HostSettings table.
using System;

using DotNetNuke.Data;

namespace DotNetNuke.Entities.Host
{
    public class HostSettings
    {
        /// <summary>
        /// The setting's value, or an empty string when it is not set.
        /// </summary>
        public static string GetHostSetting(string key)
        {
            object value = DataProvider.Instance().QueryScalar("SELECT SettingValue FROM {databaseOwner}{objectQualifier}HostSettings WHERE SettingName = @p0", key);
            return value == null || value == DBNull.Value ? string.Empty : (string)value;
        }
    }
}
