/*
 * Holds the values bound from the "Settings" configuration section. The worker reads them once,
 * when it is constructed, and copies most of them into shared Profile fields, normalizing several
 * along the way.
 */
namespace Benchmark.ImageConverterService
{
    class ConfigurationSetting
    {
        public bool StoreInDatabase { get; set; }
        public string DebugLocation { get; set; }
        public string TemporaryDirectory { get; set; }
        public string LogDirectory { get; set; }
        public int DebugDeleteLogAfterMinutes { get; set; }
        /// <summary>
        /// Read as text: "all", "alllessone" or a number, trimmed and case-insensitive. A value
        /// that fails to parse ends up as one core.
        /// </summary>
        public string CpuCoresToUse { get; set; }
        public bool PTG_Test_Only_DeleteTifAfterTestCycle { get; set; }
        public bool DeleteOriginalFile { get; set; }        
        public string CustomSelectDecscription { get; set; }
        public bool UseAsposeNotMsWordToConvert_Docf_to_Pdf { get; set; }
        public string FileNamingRules { get; set; }
        public bool UseAcrobatToConvert_PDF_to_Tif { get; set; }
        public bool IncreasePdfContrast { get; set; }
        public int PTG_TestOnly_SleepSeconds_DbUpdate { get; set; }
        /// <summary>
        /// Only 4, 8 or 32 are kept; any other value becomes 1.
        /// </summary>
        public int ColorBitsPerChannel { get; set; }
        public bool Debug { get; set; }
        public bool CustomSelectUse { get; set; }
        public bool UseAsposeNotAbcPdfToConvert_PDF_to_Tif { get; set; }
        public bool ConvertWordInSeperateThread { get; set; }
        public bool MarkCorruptFileWith_ErrCorrupt { get; set; }
        /// <summary>
        /// Holds a file path, not query text. Its contents are read only when CustomSelectUse is
        /// true.
        /// </summary>
        public string CustomSelectText { get; set; }
        public bool AllowMoreThanOneConverterToRun { get; set; }
        /// <summary>
        /// Replaced by the "Benchmark" connection string, whatever this section holds.
        /// </summary>
        public string ConnectionString { get; set; }        
        public bool OCRTiff { get; set; }
    }

}
