// Stand-in for WebSupergoo.ABCpdf11.XSettings (ABCpdf 11, not served here): the licence call.
namespace WebSupergoo.ABCpdf11
{
    public static class XSettings
    {
        /// <summary>No licence key is made for this stand-in, so every key is refused.</summary>
        public static bool InstallRedistributionLicense(string license)
        {
            return false;
        }
    }
}
