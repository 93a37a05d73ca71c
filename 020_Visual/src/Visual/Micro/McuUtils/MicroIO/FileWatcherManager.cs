/*
 * Keeps an in-memory copy of watched text files up to date. WatchFile sets up one
 * FileSystemWatcher per path, records it in a concurrent map and reads the file once. After that,
 * change, create, delete and rename events call UpdateFileContent, which rewrites the shared
 * content cache or stores null for a missing file. GetFileContent starts watching on the first
 * request for a path. One shared instance is created lazily through Manager.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Threading;

namespace Visual.Micro.McuUtils.MicroIO
{
    public class FileWatcherManager
    {
        private static FileWatcherManager _manager { get; set; }

        private static string[] SplitStringIntoLines(string content)
        {
            return content.Split(new[] { "\r\n", "\n", "\r" }, StringSplitOptions.None);
        }

        public static FileWatcherManager Manager
        {
            get
            {
                if (_manager == null)
                    _manager = new FileWatcherManager();
                return _manager;
            }
        }

        private readonly ConcurrentDictionary<string, FileSystemWatcher> watchers = new ConcurrentDictionary<string, FileSystemWatcher>();

        private readonly ConcurrentDictionary<string, string> fileContents = new ConcurrentDictionary<string, string>();

        /// <summary>
        /// A second call for the same path only logs. The watcher observes the file's directory,
        /// filtered to its file name, and only a watcher that TryAdd registers triggers the initial
        /// read.
        /// </summary>
        public void WatchFile(string path)
        {
            if (watchers.ContainsKey(path))
            {
                Console.WriteLine("Already watching file: " + path);
                return;
            }

            var watcher = new FileSystemWatcher
            {
                Path = Path.GetDirectoryName(path),
                Filter = Path.GetFileName(path),
                NotifyFilter = NotifyFilters.FileName | NotifyFilters.LastWrite
            };

            watcher.Changed += OnChanged;
            watcher.Created += OnChanged;
            watcher.Deleted += OnChanged;
            watcher.Renamed += OnRenamed;

            watcher.EnableRaisingEvents = true;
            if (watchers.TryAdd(path, watcher))
            {
                Console.WriteLine("Started watching file: " + path);
                UpdateFileContent(path);
            }
        }

        public string[] GetFileContentLines(string path)
        {
            var file = GetFileContent(path);
            // Missing, unread and empty content all give null, not an empty array.
            if (string.IsNullOrEmpty(file)) return null;
            return SplitStringIntoLines(file);
        }

        public string GetFileContent(string path)
        {
            // A missing file is stored as a null entry, so it does not start watching again. A
            // path never stored, such as one locked during the whole first read, calls WatchFile
            // again, which only logs.
            if (!fileContents.ContainsKey(path))
            {
                WatchFile(path);
            }

            if (fileContents.TryGetValue(path, out string content))
            {
                return content;
            }
            else
            {
                return null;
            }
        }

        private void OnChanged(object source, FileSystemEventArgs e)
        {
            // The cache key here is the event's FullPath (watcher directory plus name), so it
            // matches entries only for callers that passed paths in that same form.
            UpdateFileContent(e.FullPath);
        }

        private void OnRenamed(object source, RenamedEventArgs e)
        {
            try
            {
                FileSystemWatcher watcher = (FileSystemWatcher)source;
                // A rename onto the watched name reads the new file and stops any watcher
                // registered under exactly the old full path. Any other rename re-reads the old
                // path, which is cached as null once it no longer exists. Errors are swallowed.
                if (e.OldName != watcher.Filter && e.Name == watcher.Filter)
                {
                    // File renamed to match the watched filter
                    UpdateFileContent(e.FullPath);
                    StopWatchingFile(e.OldFullPath);
                }
                else
                {
                    UpdateFileContent(e.OldFullPath);
                }
            }
            catch { }            
        }

        private void OnError(object source, ErrorEventArgs e)
        {
            Console.WriteLine(e.GetException());
        }

        private void UpdateFileContent(string path)
        {
            try
            {
                if (File.Exists(path))
                {
                    // If the file stays locked through every retry, the cached content is left as
                    // it was.
                    if (IsFileClosed(path, true))
                    {
                        var content = File.ReadAllText(path);
                        fileContents[path] = content;
                        Console.WriteLine("File content updated: " + path);
                    }
                }
                else
                {
                    fileContents[path] = null;
                    Console.WriteLine("File deleted: " + path);
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error reading file " + path + ": " + ex.Message);
            }
        }
        public void StopWatchingFile(string path)
        {
            // The cached content stays after the watcher is removed.
            if (watchers.TryRemove(path, out var watcher))
            {
                watcher.EnableRaisingEvents = false;

                watcher.Dispose();
                Console.WriteLine("Stopped watching file: " + path);
            }
        }


        /// <summary>
        /// Treats the file as closed when it can be opened for reading with no sharing; a missing
        /// file counts as not closed.
        /// </summary>
        public static bool IsFileClosed(string filepath, bool wait)
        {
            // With wait set, this makes up to 10 attempts and sleeps 20 ms after each failure,
            // including the last, so a locked file returns false after about 200 ms. Only
            // IOException is caught; an access-denied error propagates.
            bool ready = false;

            int waitfor = 10;
            if (!System.IO.File.Exists(filepath))
                return false;
            do
            {
                try
                {
                    using (System.IO.File.Open(filepath, FileMode.Open, FileAccess.Read, FileShare.None)) { }
                    ready = true;
                }
                catch (IOException) { }

                if (!wait) break;
                waitfor--;

                if (!ready)
                {
                    Thread.Sleep(20);
                }
            } while (!ready && waitfor > 0);
            return ready;
        }

    }


}
