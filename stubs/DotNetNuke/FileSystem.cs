// Stand-in for DotNetNuke's portal file store (DNN, the host program, is not in this project): the
// Files table records the files under each portal's home directory.
using System.IO;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Services.FileSystem
{
    public class FileInfo
    {
        public int FileId;
        public int PortalId;
        /// <summary>
        /// The folder's path under the portal's home directory, '/'-separated, ending with '/'
        /// ("" for the home directory itself).
        /// </summary>
        public string Folder;
        public string FileName;
    }

    public class FileController
    {
        /// <summary>
        /// The file at that path under the portal's home directory, or null.
        /// </summary>
        public FileInfo GetFile(string filePath, int portalId)
        {
            int slash = filePath.LastIndexOf('/') + 1;
            return CBO.FillObject<FileInfo>(DataProvider.Instance().Query("SELECT * FROM {databaseOwner}{objectQualifier}Files WHERE PortalId = @p0 AND Folder = @p1 AND FileName = @p2",
                portalId, filePath.Substring(0, slash), filePath.Substring(slash)));
        }

        public FileInfo GetFileById(int fileId, int portalId)
        {
            return CBO.FillObject<FileInfo>(DataProvider.Instance().Query("SELECT * FROM {databaseOwner}{objectQualifier}Files WHERE FileId = @p0 AND PortalId = @p1", fileId, portalId));
        }
    }

    public class FileSystemUtils
    {
        /// <summary>
        /// Records in the store every file under the portal's home directory (its path on disk)
        /// that the store does not hold yet.
        /// </summary>
        public static void Synchronize(int portalId, int administratorRoleId, string homeDirectory)
        {
            string root = Path.GetFullPath(homeDirectory).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            foreach (string file in Directory.GetFiles(root, "*", SearchOption.AllDirectories))
            {
                string path = file.Substring(root.Length).Replace(Path.DirectorySeparatorChar, '/');
                int slash = path.LastIndexOf('/') + 1;
                DataProvider.Instance().Query("INSERT INTO {databaseOwner}{objectQualifier}Files (PortalId, Folder, FileName) SELECT @p0, @p1, @p2 "
                    + "WHERE NOT EXISTS (SELECT 1 FROM {databaseOwner}{objectQualifier}Files WHERE PortalId = @p0 AND Folder = @p1 AND FileName = @p2)",
                    portalId, path.Substring(0, slash), path.Substring(slash)).Close();
            }
        }
    }
}
