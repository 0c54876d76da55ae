/*
 * Disk cache of files under a folder inside the platform temp path, indexed in memory by relative
 * path. The constructor indexes every file already present, so earlier downloads are found again
 * after a restart. Each entry is a FileWrapper whose own lock serializes checking, opening,
 * writing and deleting its file. SaveFile also uses a flag set by Enter and cleared by Release,
 * and it never writes over a file that already exists on disk.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace ZalteVik.Misc
{
    internal class FilesLocalCache : IFilesLocalCache
    {
        /// <summary>
        /// Keys are paths relative to tempFolderPath, the same strings FilesLoader passes in, such
        /// as endpoint\name.
        /// </summary>
        private readonly Dictionary<string, FileWrapper> filesCache;
        private readonly object filesCacheLocker;
        /// <summary>
        /// A separate lock so that concurrent saves of different files do not both try to create
        /// the same parent folder.
        /// </summary>
        private readonly object directoryCreationLocker;
        private readonly string tempFolderPath;

        internal FilesLocalCache(string folderName)
        {
            this.filesCache = new Dictionary<string, FileWrapper>();
            this.filesCacheLocker = new object();
            this.directoryCreationLocker = new object();

            this.tempFolderPath = Path.Combine(Const.TEMP_PATH, folderName);
            if (!Directory.Exists(this.tempFolderPath))
                Directory.CreateDirectory(this.tempFolderPath);

            foreach (var path in Directory.EnumerateFiles(this.tempFolderPath, "*", SearchOption.AllDirectories).ToArray())
            {
                // Strips the root and its separator, so root\hist\day1 becomes the key hist\day1.
                // This matches the keys SaveFile adds.
                var tempPath = path.Remove(0, this.tempFolderPath.Length + 1);
                this.filesCache.Add(tempPath, new FileWrapper(tempPath, this.tempFolderPath));
            }
        }

        /// <summary>
        /// Returns true only with an open read stream, which the caller then owns. An unknown path
        /// or a file missing on disk gives false and a null stream.
        /// </summary>
        public bool TryGetFile(string path, out Stream fileStream)
        {
            fileStream = null;

            FileWrapper file;
            lock (this.filesCacheLocker)
            {
                if (!this.filesCache.TryGetValue(path, out file))
                    return false;
            }

            if (!file.TryOpen(out fileStream))
                return false;

            return true;
        }

        /// <summary>
        /// The index entry is added before the write. A failed save therefore leaves an entry whose
        /// file may be absent, and TryGetFile then reports it as missing.
        /// </summary>
        public void SaveFile(string path, Stream fileStream)
        {
            FileWrapper file;
            lock (this.filesCacheLocker)
            {
                if (!this.filesCache.TryGetValue(path, out file))
                    this.filesCache.Add(path, file = new FileWrapper(path, this.tempFolderPath));
            }

            try
            {
                // If the flag is already set, this call returns at once without writing.
                if (!file.Enter())
                    return;

                // An existing file is never overwritten. Save also opens with CreateNew, which
                // throws if the file has appeared in the meantime.
                if (file.Exists)
                    return;

                var parentDir = Path.GetDirectoryName(file.FullPath);
                if (string.IsNullOrEmpty(parentDir))
                    return;

                lock (this.directoryCreationLocker)
                {
                    if (!Directory.Exists(parentDir))
                        Directory.CreateDirectory(parentDir);
                }

                file.Save(fileStream);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
                // On any failure the file is removed. Because no token is given, this waits as
                // long as another handle keeps the file open.
                file.Delete(CancellationToken.None);
            }
            finally
            {
                file.Release();
            }
        }

        /// <summary>
        /// Does nothing for a path that is not indexed. The index entry itself is kept, so a later
        /// save reuses it.
        /// </summary>
        public void Delete(string path, CancellationToken cancellationToken)
        {
            FileWrapper file;
            lock (this.filesCacheLocker)
            {
                if (!this.filesCache.TryGetValue(path, out file))
                    return;
            }

            file.Delete(cancellationToken);
        }


        private class FileWrapper
        {
            private readonly object locker;
            private bool isLockedNow;

            public bool Exists
            {
                get
                {
                    lock (this.locker)
                    {
                        return File.Exists(this.FullPath);
                    }
                }
            }

            public string FullPath { get; }

            public FileWrapper(string path, string tempFolderPath)
            {
                this.FullPath = Path.Combine(tempFolderPath, path);
                this.locker = new object();
            }

            /// <summary>
            /// The existence check and the open happen under the wrapper lock, so a concurrent
            /// Delete cannot remove the file between them. The stream stays open after the lock is
            /// released.
            /// </summary>
            public bool TryOpen(out Stream stream)
            {
                stream = null;

                lock (this.locker)
                {
                    if (!File.Exists(this.FullPath))
                        return false;

                    stream = new FileStream(this.FullPath, FileMode.Open, FileAccess.Read);
                }

                return stream != null;
            }

            /// <summary>
            /// Rewinds the source before copying and closes it afterwards, so the MemoryStream
            /// handed over by FilesLoader is used up.
            /// </summary>
            public void Save(Stream stream)
            {
                lock (this.locker)
                {
                    using var fileStream = new FileStream(this.FullPath, FileMode.CreateNew, FileAccess.Write);
                    stream.Seek(0, SeekOrigin.Begin);
                    stream.CopyTo(fileStream);
                    stream.Close();
                }
            }

            /// <summary>
            /// Polls every 100 ms while another handle has the file open, holding the wrapper lock
            /// throughout, so TryOpen, Save and Exists on this path wait as well. Cancellation
            /// before the wait returns without deleting. Cancellation during the wait makes Wait
            /// throw OperationCanceledException.
            /// </summary>
            public void Delete(CancellationToken cancellationToken)
            {
                lock (this.locker)
                {
                    if (!File.Exists(this.FullPath))
                        return;

                    while (!cancellationToken.IsCancellationRequested && this.IsOpenedNow())
                        Task.Delay(100, cancellationToken).Wait(cancellationToken);

                    if (cancellationToken.IsCancellationRequested)
                        return;

                    File.Delete(this.FullPath);
                }
            }

            /// <summary>
            /// A try-acquire that does not block: it returns false instead of waiting when the flag
            /// is already set.
            /// </summary>
            public bool Enter()
            {
                lock (this.locker)
                {
                    if (this.isLockedNow)
                        return false;

                    this.isLockedNow = true;
                    return true;
                }
            }

            public void Release()
            {
                lock (this.locker)
                {
                    this.isLockedNow = false;
                }
            }

            /// <summary>
            /// Probes by opening the file for read and write. Any exception counts as the file
            /// being open, not only a sharing conflict.
            /// </summary>
            private bool IsOpenedNow()
            {
                try
                {
                    using var fileStream = new FileStream(this.FullPath, FileMode.Open, FileAccess.ReadWrite);
                }
                catch (Exception)
                {
                    return true;
                }

                return false;
            }
        }
    }
}
