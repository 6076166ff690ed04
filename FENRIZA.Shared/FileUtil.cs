using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace FENRIZA
{
    public static class FileUtil
    {
        /// <summary>
        /// The processes that hold the file open, read from the open file handles listed under
        /// /proc/[pid]/fd. An empty list means no process holds it; a missing file throws
        /// FileNotFoundException.
        /// </summary>
        public static List<Process> WhoIsLocking(string path)
        {
            string fullPath = Path.GetFullPath(path);
            if (!File.Exists(fullPath))
            {
                throw new FileNotFoundException($"Could not find file '{fullPath}'.", fullPath);
            }
            var processes = new List<Process>();
            foreach (string processFolder in Directory.GetDirectories("/proc"))
            {
                if (!int.TryParse(Path.GetFileName(processFolder), out int pid))
                {
                    continue;
                }
                try
                {
                    foreach (string handle in Directory.GetFiles(Path.Combine(processFolder, "fd")))
                    {
                        if (new FileInfo(handle).LinkTarget == fullPath)
                        {
                            processes.Add(Process.GetProcessById(pid));
                            break;
                        }
                    }
                }
                catch (Exception)
                {
                    // The process ended while it was read, or its handles may not be read.
                }
            }
            return processes;
        }
    }
}
