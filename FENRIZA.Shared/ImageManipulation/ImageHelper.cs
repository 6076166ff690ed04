using System.IO;
using ImageMagick;

namespace FENRIZA.Shared.ImageManipulation
{
    public static class ImageHelper
    {
        /// <summary>
        /// Makes the folder and gives it to the image library (Magick.NET) for its temporary files.
        /// </summary>
        public static void InitializeNetStandard(string folder)
        {
            Directory.CreateDirectory(folder);
            MagickNET.SetTempDirectory(folder);
        }
    }
}
