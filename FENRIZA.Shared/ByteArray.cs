using System.IO;

namespace FENRIZA
{
    /// <summary>
    /// Reads and writes whole files as byte arrays.
    /// </summary>
    public static class ByteArray
    {
        public static byte[] FromFile(string path)
        {
            return File.ReadAllBytes(path);
        }

        /// <summary>
        /// Writes the bytes, making the file's folder first when it is missing.
        /// </summary>
        public static bool ToFile(string path, byte[] bytes)
        {
            string folder = Path.GetDirectoryName(Path.GetFullPath(path));
            if (!string.IsNullOrEmpty(folder))
            {
                Directory.CreateDirectory(folder);
            }
            File.WriteAllBytes(path, bytes);
            return true;
        }
    }
}
