/*
 * Copies every file in a directory into a destination directory, creating the destination first,
 * and when asked repeats this for each subdirectory into a same-named subdirectory of the
 * destination.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.CompilerServices;
using System.Security;

namespace ZenmeTo.Util
{
    public static class Utils
    {
        /// <summary>
        /// Copies one directory to another.
        /// </summary>
        /// <exception cref="DirectoryNotFoundException"/>
        /// <exception cref="ArgumentException"/>
        /// <exception cref="ArgumentNullException"/>
        /// <exception cref="IOException"/>
        /// <exception cref="PathTooLongException"/>
        /// <exception cref="System.Security.SecurityException"/>
        public static void CopyDirectory(string sourceDir, string destinationDir, bool recursive)
        {
            var dir = new DirectoryInfo(sourceDir);

            if (!dir.Exists)
                throw new DirectoryNotFoundException(
                    "Source directory not found: " + dir.FullName);

            // The subdirectory list is taken before the destination is created. A destination
            // created directly inside the source is therefore not among the directories copied at
            // this level.
            DirectoryInfo[] dirs = dir.GetDirectories();

            // Creates the destination and any missing parents. An existing destination is accepted
            // as is.
            Directory.CreateDirectory(destinationDir);

            foreach (FileInfo file in dir.GetFiles())
            {
                string targetFilePath = Path.Combine(destinationDir, file.Name);
                // CopyTo does not overwrite, so an existing target file throws IOException and
                // stops the copy partway through.
                file.CopyTo(targetFilePath);
            }

            if (recursive)
            {
                foreach (DirectoryInfo subDir in dirs)
                {
                    string newDestinationDir = Path.Combine(destinationDir, subDir.Name);
                    CopyDirectory(subDir.FullName, newDestinationDir, true);
                }
            }
        }
    }
}
