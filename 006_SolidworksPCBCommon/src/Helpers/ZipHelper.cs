/*
 * Builds zip archives from directory trees and extracts whole archives or single entries.
 * ZipDirectory lists every file under the source and uses GetEntryNames to cut a shared folder
 * prefix from each path to make the entry name. It then writes the files that pass the filter with
 * the fastest compression.
 */
using System;
using System.IO;
using System.IO.Compression;

namespace SolidworksPCBCommon.Helpers
{
    public static class ZipHelper
    {
        /// <summary>
        /// Each name must start with sourceFolder, because the prefix is removed by character
        /// position.
        /// </summary>
        private static string[] GetEntryNames(string[] names, string sourceFolder, bool includeBaseName)
        {
            if (names == null || names.Length == 0)
            {
                return new string[0];
            }

            if (includeBaseName)
            {
                // Cutting back to the parent keeps the top folder in each entry. For source
                // "C:\data\proj" and file "C:\data\proj\a\b.txt", the entry is "a\b.txt" without
                // the base name and "proj\a\b.txt" with it.
                sourceFolder = Path.GetDirectoryName(sourceFolder);
            }

            // Adds one for the separator after the folder unless it already ends with one, so
            // "C:\data" removes 8 characters.
            int length = string.IsNullOrEmpty(sourceFolder) ? 0 : sourceFolder.Length;
            if (length > 0 && sourceFolder[length - 1] != Path.DirectorySeparatorChar && sourceFolder[length - 1] != Path.AltDirectorySeparatorChar)
            {
                length++;
            }

            var result = new string[names.Length];
            for (int i = 0; i < names.Length; i++)
            {
                result[i] = names[i].Substring(length);
            }
            return result;
        }

        public static void ZipDirectory(string sourceDirectory, string archiveName, bool includeBaseDirectory, Predicate<string> filter = null)
        {
            // Entry names are derived for every file, including those the filter later skips.
            string[] names = Directory.GetFiles(sourceDirectory, "*", SearchOption.AllDirectories);        

            //entryNames - names of the files inside the zip archive
            string[] entryNames = GetEntryNames(names, sourceDirectory, includeBaseDirectory);

            //create target directory for archive file
            if (Path.IsPathRooted(archiveName))
            {
                // Only rooted archive paths get their directory created.
                var directoryPart = Path.GetDirectoryName(archiveName);
                if (!Directory.Exists(directoryPart))
                {
                    Directory.CreateDirectory(directoryPart);
                }
            }

            // FileMode.Create overwrites an existing archive.
            using (FileStream zipToOpen = new FileStream(archiveName, FileMode.Create))
            using (ZipArchive archive = new ZipArchive(zipToOpen, ZipArchiveMode.Create))
            {
                for (int i = 0; i < names.Length; i++)
                {
                    if (filter == null || filter(names[i]))
                    {
                        archive.CreateEntryFromFile(names[i], entryNames[i], CompressionLevel.Fastest);
                    }
                }
            }
        }

        
        public static void UnZip(string pathToArchive, string targetDirectory)
        {
            ZipFile.ExtractToDirectory(pathToArchive, targetDirectory);
        }

        public static bool ExtractFile(string pathToArchive, string fileName, string targetFileFullPath)
        {
            var res = false;
            using (ZipArchive archive = ZipFile.OpenRead(pathToArchive))
            {
                foreach (ZipArchiveEntry entry in archive.Entries) {
                    // Compares only the entry's last path segment, ignoring case, so the first
                    // entry with that name in any folder is taken. ExtractToFile is called without
                    // overwrite, so an existing target file makes it throw.
                    if (entry.Name.Equals(fileName, StringComparison.OrdinalIgnoreCase))
                    {
                        entry.ExtractToFile(targetFileFullPath);
                        res = true;
                        break;
                    }
                }
            }

            return res;
        }
    }
}
