/*
 * Builds an install package file from a zip archive. The archive is wrapped as an install source,
 * and the named executable is found in the resulting install folder and marked as the main file.
 * The definition then writes its container into a newly created file. The nested source turns the
 * archive's file entries into a folder tree and keeps a path-to-entry map. OpenContentStream
 * relies on that map, which is filled only by GetInstallContent.
 */
using System;
using System.Collections.Generic;
using ELBEFEN.Dravimex.Hosting.Service.Install.Definition;
using System.IO;
using ELBEFEN.Dravimex.Tools.Zip;
using ELBEFEN.Dravimex.Hosting.Service.Install.FileSys;

namespace VALDEZO.GALLENEX.Scanning.Service
{
    internal static class InstallTools
    {
        public static void CreateInstallPackage(string agentSourceZipFile, string targetPackageFile, string serviceExe)
        {
            InstallDefinition def = new InstallDefinition();
            def.Sources.Add(new ZipFileSource(new ZipFile(agentSourceZipFile)));

            // Passing false, unlike the true used when the tree is built, returns null for an
            // absent executable instead of creating it, so the build stops.
            DefinitionFile exeFile = def.InstallFolder.GetFile(serviceExe, false) as DefinitionFile;
            if (exeFile == null)
            {
                throw new InvalidOperationException("Main executable not found.");
            }
            def.MainExeFile = exeFile;

            def.ResetContent();
            string inst_package_name = targetPackageFile;
            // FileMode.Create replaces any existing package. The block is empty because the work
            // is done by CreateInstallContainer and by disposing the container and then the
            // stream.
            using (FileStream fs = System.IO.File.Open(inst_package_name, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
            using (var cont = def.CreateInstallContainer(fs))
            {}
        }


        class ZipFileSource : Source
        {
            ZipFile _zipFile;
            Dictionary<string, ZipEntry> _zipEntries;

            public ZipFileSource(ZipFile zipFile)
                : base()
            {
                _zipFile = zipFile;
            }

            public override string Description
            {
                get
                {
                    return _zipFile.Name;
                }
            }

            public override bool Equals(Source otherSource)
            {
                return ReferenceEquals(this, otherSource);
            }

            protected override ELBEFEN.Dravimex.Hosting.Service.Install.FileSys.Folder GetInstallContent()
            {
                // The map is rebuilt on every call and ignores case, so two entries whose paths
                // differ only in case make Add throw.
                _zipEntries = new Dictionary<string, ZipEntry>(StringComparer.OrdinalIgnoreCase);
                Folder root = new Folder();
                ELBEFEN.Dravimex.Hosting.Service.Install.FileSys.File file;
                foreach (ZipEntry entry in _zipFile)
                {
                    // Directory entries are skipped, because folders are created from the file
                    // paths themselves.
                    if (!entry.IsDirectory)
                    {
                        file = root.GetFile(entry.Name, true);       //  create file and all folders to it
                        file.LastWriteTime = entry.ModificationDateUtc;
                        _zipEntries.Add(file.FullName, entry);
                    }
                }
                return root;
            }

            public override Stream OpenContentStream(string filePathName)
            {
                ZipEntry entry;
                if (!_zipEntries.TryGetValue(filePathName, out entry))
                {
                    throw new InvalidOperationException("File not found in install definition: " + filePathName);
                }
                return _zipFile.GetInputStream(entry);
            }
        }

    }
}
