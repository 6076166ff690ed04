using System;
using System.Collections.Generic;
using System.IO;

namespace FENRIZA.Shared.Business
{
    /// <summary>
    /// Deletes files at once, or keeps the paths of files still held open by a process and
    /// deletes them on a later DeleteFilesList call.
    /// </summary>
    public static class DeleteFilesWhenAvailable
    {
        private static readonly object _locker = new object();
        private static readonly List<string> _pending = new List<string>();

        public static void DeleteFile(string path)
        {
            DeleteFile(path, true, null);
        }

        /// <summary>
        /// An empty path is nothing to do. With keepForLater False a file that cannot be
        /// deleted now is left alone. The handler, when given, gets the outcome as its sender.
        /// </summary>
        public static void DeleteFile(string path, bool keepForLater, EventHandler handler)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                return;
            }
            string message = TryDelete(path);
            if (message != null && keepForLater)
            {
                lock (_locker)
                {
                    if (!_pending.Contains(path))
                    {
                        _pending.Add(path);
                    }
                }
                message += " Kept for a later retry.";
            }
            handler?.Invoke(message ?? $"Deleted {path}", EventArgs.Empty);
        }

        /// <summary>
        /// Retries every kept path and reports each outcome through the handler, the message text
        /// being the sender. Paths still held stay in the list.
        /// </summary>
        public static void DeleteFilesList(EventHandler handler)
        {
            List<string> paths;
            lock (_locker)
            {
                paths = new List<string>(_pending);
            }
            foreach (string path in paths)
            {
                string message = TryDelete(path);
                if (message == null)
                {
                    lock (_locker)
                    {
                        _pending.Remove(path);
                    }
                }
                handler?.Invoke(message ?? $"Deleted {path}", EventArgs.Empty);
            }
        }

        /// <summary>
        /// Null when the file is gone, otherwise why it is still there.
        /// </summary>
        private static string TryDelete(string path)
        {
            try
            {
                if (File.Exists(path))
                {
                    if (FileUtil.WhoIsLocking(path).Count > 0)
                    {
                        return $"{path} is held by another process.";
                    }
                    File.Delete(path);
                }
                return null;
            }
            catch (Exception ex)
            {
                return $"{path} could not be deleted: {ex.Message}";
            }
        }
    }
}
