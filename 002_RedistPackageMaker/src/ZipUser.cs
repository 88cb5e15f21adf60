/*
 * Installs or removes the files packed in the embedded zip resource under the folder given in
 * value. With key "-i" every entry is extracted there, replacing existing files; with any other
 * key each entry's path under that folder is deleted if present. Folders that held the removed
 * entries are deleted afterward when left empty.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Ionic.Zip;

namespace RedistPackageMaker
{
    class ZipUser
    {
        public static void doZipOperation(String key, String value)
        {
            Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("RedistPackageMaker.redist.zip");

            using (ZipFile zip = ZipFile.Read(stream))
            {
                // store a set of directory paths so I can do delete empty folders afterwards
                HashSet<string> parentFolders = new HashSet<string>();
                foreach (ZipEntry entry in zip)
                {
                    // install
                    if (key.Equals("-i"))
                    {
                        entry.Extract(value, ExtractExistingFileAction.OverwriteSilently);
                    }
                    // uninstall
                    else
                    {
                        // construct absolute paths relative to the given install location for deletion
                        string absolutePath = Path.Combine(value, entry.FileName);
                        // The set stores each parent folder once, however many entries share it.
                        parentFolders.Add(Path.GetDirectoryName(absolutePath));
                        if (File.Exists(absolutePath))
                        {
                            File.Delete(absolutePath);
                        }
                    }
                }

                // delete empty directories
                foreach (string folder in parentFolders)
                {
                    // A folder still holding files or subfolders that are not in the package is
                    // kept.
                    if (Directory.Exists(folder) && !Directory.EnumerateFileSystemEntries(folder).Any())
                    {
                        Directory.Delete(folder);
                    }
                }
            }
        }
    }
}
