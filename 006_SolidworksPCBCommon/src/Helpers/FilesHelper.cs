/*
 * Sets or clears the read-only attribute on one file or on a whole directory tree.
 */
using System;
using System.IO;

namespace SolidworksPCBCommon.Helpers
{
    public static class FilesHelper
    {
        // Making all files and directory as read-only
        public static void SetFilesReadonlyFlag(string rootDirectory, bool roFlag = true)
        {
            ChangeReadOnlyFlag(new DirectoryInfo(rootDirectory), roFlag);
        }

        /// <summary>
        /// Depth-first, so subdirectories and files are changed before the directory itself.
        /// Attributes are replaced outright, so flags such as Hidden are cleared as well.
        /// </summary>
        private static void ChangeReadOnlyFlag(DirectoryInfo di, bool roFlag)
        {
            foreach (DirectoryInfo subDi in di.GetDirectories())
                ChangeReadOnlyFlag(subDi, roFlag);

            foreach (FileInfo file in di.GetFiles())
                file.Attributes = roFlag ? FileAttributes.ReadOnly : FileAttributes.Normal;

            di.Attributes = roFlag ? FileAttributes.ReadOnly : FileAttributes.Normal;
        }

        /// <summary>
        /// Changes only the read-only bit. Returns false when the file is missing or the change
        /// throws.
        /// </summary>
        public static bool SetFileReadonlyFlag(string fileFullPath, bool roFlag = true)
        {
            if (!File.Exists(fileFullPath))
            {
                return false;
            }
            try
            {
                var fInfo = new FileInfo(fileFullPath);
                fInfo.IsReadOnly = roFlag;
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
