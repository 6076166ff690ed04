/*
 * Runs the polling loop of the conversion service. The constructor binds settings, prepares the
 * working folders and helpers, and builds a Serilog logger that routes each event by its "type"
 * and "file" properties. Load then checks the settings, copies them into the shared Profile fields
 * and logs a startup summary. ExecuteAsync calls DoWork repeatedly, and each cycle hands the
 * connection and settings to a fresh bDocuments, which reports back through WriteEntry and
 * DebugEntry. The loop pauses a minute only when a cycle converted nothing, and a named global
 * mutex stops a second instance from working unless settings allow it.
 */
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using System;
using System.IO;
using System.Net.Mime;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using ImageConversionService;
using ImageConversionService.Business;
using Serilog;
using Serilog.Events;
using FENRIZA.Shared.ImageManipulation;
using Microsoft.Extensions.Hosting.WindowsServices;
using Context = Serilog.Context;
using System.Reflection;
using Serilog.Context;
using System.Runtime.InteropServices;
using FENRIZA.Shared.Business;

namespace Benchmark.ImageConverterService
{
    public class Worker : BackgroundService
    {
        /// <summary>
        /// Entry kinds for WriteLogEntry: only EntryError and EntryWarning change the level.
        /// EntryInformation, EntryService and any other number log as Information.
        /// </summary>
        private const int EntryInformation = 0;
        private const int EntryWarning = 1;
        private const int EntryError = 2;
        private const int EntryService = 3;
        /// <summary>
        /// Value of the "type" log property that sends an event to the per-file debug sink instead
        /// of the main log.
        /// </summary>
        private const string DebugEventType = "debug";

        private readonly ConfigurationSetting Settings;
        private readonly string OCRWorkingDirectory;
        private readonly string PDFWorkingDirectory;
        /// <summary>
        /// Stays empty unless the connection string contains "CATALOG". It is shown in the startup
        /// summary and checked by the test-mode guard.
        /// </summary>
        private string _catalogMsg = string.Empty;
        private readonly IHostApplicationLifetime _hostApplicationLifetime;
        /// <summary>
        /// Startup summary built by Load and passed to every ConvertFiles call.
        /// </summary>
        private string _envData;
        private bool _AppIsAlreadyRunning;
        /// <summary>
        /// Static, so the mutex stays referenced, and owned, for as long as the process runs.
        /// </summary>
        private static Mutex _instanceMutex;

        public Worker(IConfiguration configuration,
            IHostApplicationLifetime hostApplicationLifetime)
        {
            _hostApplicationLifetime = hostApplicationLifetime;
            // If the "Settings" section is absent, Get yields null and the next line throws.
            Settings = configuration.GetSection("Settings").Get<ConfigurationSetting>();
            Settings.ConnectionString = configuration.GetConnectionString("Benchmark");
            PDFWorkingDirectory = Path.Combine(Settings.TemporaryDirectory, "PDF");
            OCRWorkingDirectory = Path.Combine(Settings.TemporaryDirectory, "OCR");
            // The helpers are pointed at subfolders of the temporary directory, and DoWork deletes
            // those subfolders after each cycle.
            ImageHelper.InitializeNetStandard(Settings.TemporaryDirectory);
            PDFHelper.Initialize(PDFWorkingDirectory);
            FENRIZA.Shared.ImageManipulation.OCR.Initialize(OCRWorkingDirectory);

            // The logger is built before Load because Load writes the startup summary through it.
            Log.Logger = new LoggerConfiguration()
                .Enrich.FromLogContext()
                .MinimumLevel.Information()
                .WriteTo.Map("type", "", (type, wt) =>
                {
                    if (type == DebugEventType)
                    {
                        // Debug events are routed again by their "file" property, giving each
                        // distinct path its own asynchronous file sink. That path's folder is
                        // created when its sink is first made.
                        wt.Map("file", "", (file, wtf) =>
                            wtf.Async(a =>
                            {
                                System.IO.Directory.CreateDirectory(Path.GetDirectoryName(file));
                                a.File(file);
                            }));
                    }
                    else if (!string.IsNullOrWhiteSpace(Settings.LogDirectory))
                    {
                        // Non-debug events go to a daily rolling log.txt when LogDirectory is set,
                        // otherwise to the console only when not running as a service. As a
                        // service without a LogDirectory, they are written nowhere.
                        System.IO.Directory.CreateDirectory(Settings.LogDirectory);
                        wt.Async(a => a.File(Path.Combine(Settings.LogDirectory, "log.txt"), 
                            rollingInterval: RollingInterval.Day));
                    }
                    else if (WindowsServiceHelpers.IsWindowsService() == false)
                    {
                        wt.Async(a => a.Console());
                    }
                })
                .CreateLogger();
            // Load can throw, for example when the custom query file cannot be read, and that
            // aborts construction of the worker.
            Load();
        }

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            WriteLogEntry(EntryService, "Service", "Service Started");
            while (!stoppingToken.IsCancellationRequested)
            {
                WriteLogEntry(EntryService, "Service", "Service Task Started");
                // DoWork runs synchronously on this loop and reports whether anything was
                // converted. It catches its own exceptions, so a failed cycle counts as no work.
                bool workDone = DoWork();
                // Checked right after a cycle, so a stop requested during a long conversion exits
                // without waiting.
                if (stoppingToken.IsCancellationRequested)
                {
                    WriteLogEntry(EntryService, "Service", "Service Stopped");
                    //also shut down logger and remove file locks
                    Log.CloseAndFlush();
                    return;
                }
                // Don't wait because we had work to do; see if there's more
                if (!workDone)
                {
                    // If a stop is requested during the wait, Wait1Minute rethrows the
                    // cancellation and ExecuteAsync ends there.
                    await Wait1Minute(stoppingToken).ConfigureAwait(false);
                }
                WriteLogEntry(EntryService, "Service", "Service Task Completed");
            }
            // Reached when cancellation is caught by the loop condition rather than by the check
            // after DoWork or by the wait.
            WriteLogEntry(EntryService, "Service", "Service Stopped");
        }

        public override async Task StartAsync(CancellationToken cancellationToken)
        {
            // Logs at Warning level, then lets the base class start ExecuteAsync.
            WriteLogEntry(EntryWarning, "Service", "Service Manually Started");
            await base.StartAsync(cancellationToken);
        }

        public override async Task StopAsync(CancellationToken cancellationToken)
        {
            WriteLogEntry(EntryWarning, "Service", "Service Manually Stopped");
            // The base implementation signals the stopping token, which ends the loop in
            // ExecuteAsync.
            await base.StopAsync(cancellationToken);
        }

        private async Task Wait1Minute(CancellationToken stoppingToken)
        {
            try
            {
                // A cancelled token makes Task.Delay throw. The exception is logged as an error,
                // the logger is flushed and the exception is rethrown.
                await Task.Delay(60000, stoppingToken).ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                WriteEntry(EntryError, "Error", ex.ToString());
                //also shut down logger and remove file locks
                Log.CloseAndFlush();
                throw;
            }
        }

        private bool IsAppRunning()
        {
            string AppGuid = "e50cf829-f6b9-471e-8d9f-67eac3699f09";

            // initiallyOwned is true, so the first process creates and owns the machine-wide
            // mutex. A later process gets isNewInstance false and reports that the app is already
            // running.
            _instanceMutex = new Mutex(true, @"Global\" + AppGuid, out bool isNewInstance);
            return !isNewInstance;
        }

        private void Load()
        {
            // When more than one converter may run, no mutex is created and _AppIsAlreadyRunning
            // stays false.
            if (Settings.AllowMoreThanOneConverterToRun == false)
            {
                _AppIsAlreadyRunning = IsAppRunning();
            }

            var logMsg = "Logging is off.";
            if (Settings.Debug)
            {
                Profile._DebugDeleteLogAfterMinutes = Settings.DebugDeleteLogAfterMinutes;
                logMsg = "Logging to " + Settings.DebugLocation + " delete after " + Profile._DebugDeleteLogAfterMinutes.ToString() + " minutes.";
            }
            var cstr = Settings.ConnectionString;
            var upper = cstr.ToUpper();
            // Example: "Data Source=s;Initial Catalog=Db1;User ID=u" gives "Catalog=Db1", cut from
            // the original casing up to the next semicolon. With no semicolon after it, the rest
            // of the string is taken.
            var posStart = upper.IndexOf("CATALOG");
            if (posStart > -1)
            {
                var posEnd = upper.IndexOf(";", posStart);
                _catalogMsg = posEnd > -1 ? cstr.Substring(posStart, posEnd - posStart) : cstr.Substring(posStart);
            }
            // Example: "AllLessOne" on 8 processors gives "7", so 7 cores. On 1 processor it gives
            // "0", and an unparsable value leaves TryParse at 0; both are raised to 1 below. A
            // null setting throws here.
            string cpuKeyValue = Settings.CpuCoresToUse.Trim().ToLower();
            if (cpuKeyValue == "all")
            {
                cpuKeyValue = Environment.ProcessorCount.ToString();
            }
            else if (cpuKeyValue == "alllessone")
            {
                cpuKeyValue = (Environment.ProcessorCount - 1).ToString();
            }
            int.TryParse(cpuKeyValue, out Profile._CPU_CoresToUse);
            if (Profile._CPU_CoresToUse < 1)
            {
                Profile._CPU_CoresToUse = 1;
            }

            Profile._convertWordInSeperateThread = Settings.ConvertWordInSeperateThread;
            Profile._FENRIZA_Test_Only_DeleteTifAfterTestCycle = Settings.PTG_Test_Only_DeleteTifAfterTestCycle;
            // A negative sleep is made positive; for example, -5 becomes 5.
            Profile._FENRIZA_TestOnly_SleepSeconds_DbUpdate = Math.Abs(Settings.PTG_TestOnly_SleepSeconds_DbUpdate);
            Profile._UseAsposeNotMsWordToConvert_Docf_to_Pdf = Settings.UseAsposeNotMsWordToConvert_Docf_to_Pdf;
            // A true value is turned back to false here, so Profile holds false for this option.
            // The contrast and UseAsposeNotAbcPdfToConvert_PDF_to_Tif options below follow the
            // same pattern.
            if (Profile._UseAsposeNotMsWordToConvert_Docf_to_Pdf == true)
            {
                Profile._UseAsposeNotMsWordToConvert_Docf_to_Pdf = false;
            }
            Profile._UseAsposeNotAbcPdfToConvert_PDF_to_Tif = Settings.UseAsposeNotAbcPdfToConvert_PDF_to_Tif;
            if (Profile._UseAsposeNotAbcPdfToConvert_PDF_to_Tif == true)
            {
                Profile._UseAsposeNotAbcPdfToConvert_PDF_to_Tif = false;
            }
            // Stored lowercased; a null FileNamingRules throws here.
            Profile._FileNamingRules = Settings.FileNamingRules.ToLower();
            Profile._UseAcrobatToConvert_PDF_to_Tif = Settings.UseAcrobatToConvert_PDF_to_Tif;
            // Setting UseAcrobatToConvert_PDF_to_Tif overrides the parsed core count with a single
            // core.
            if (Settings.UseAcrobatToConvert_PDF_to_Tif == true)
            {
                Profile._CPU_CoresToUse = 1;
            }
            Profile._IncreasePdfContrast = Settings.IncreasePdfContrast;
            if (Profile._IncreasePdfContrast == true)
            {
                Profile._IncreasePdfContrast = false;
            }
            string isColorError = string.Empty;
            // Only 4, 8 or 32 are accepted. Any other value, such as 16 or 0, falls back to 1.
            Profile._ColorBitsPerChannel = 1;
            if (Settings.ColorBitsPerChannel == 4 || Settings.ColorBitsPerChannel == 8 || Settings.ColorBitsPerChannel == 32)
            {
                Profile._ColorBitsPerChannel = Settings.ColorBitsPerChannel;
            }
            Profile._MarkCorruptFileWith_ErrCorrupt = Settings.MarkCorruptFileWith_ErrCorrupt;
            Profile._OCRTiff = Settings.OCRTiff;

            Profile._tempFolder = Settings.TemporaryDirectory;
            // The temporary folder is created if absent; CreateDirectory does nothing if it
            // already exists.
            Directory.CreateDirectory(Profile._tempFolder);
            StringBuilder sb = new StringBuilder();
            sb.AppendLine("Application Started: " + DateTime.Now.ToString());
            sb.AppendLine(System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString());
            sb.AppendLine("Startup Location: " + System.Reflection.Assembly.GetExecutingAssembly().Location);
            sb.AppendLine("Catalog: " + _catalogMsg);
            sb.AppendLine("Images Stored In Database: " + Settings.StoreInDatabase.ToString());
            sb.AppendLine("Temp Folder: " + Settings.TemporaryDirectory);
            sb.AppendLine(logMsg);
            sb.AppendLine("Using " + Profile._CPU_CoresToUse.ToString() + " CPU Cores");
            sb.AppendLine("Using ConvertWordInSeperateThread " + Profile._convertWordInSeperateThread.ToString());
            sb.AppendLine("Using UseAsposeNotMsWordToConvert_Docf_to_Pdf (obsolete)" + Profile._UseAsposeNotMsWordToConvert_Docf_to_Pdf.ToString());
            if (Profile._UseAsposeNotMsWordToConvert_Docf_to_Pdf == true)
            {
                Profile._UseAsposeNotMsWordToConvert_Docf_to_Pdf = false;
                sb.AppendLine("Configuration Error:  Aspose MS Word to PDF is no longer a licensed option.");
            }
            if (Profile._UseAcrobatToConvert_PDF_to_Tif == false)
            {
                sb.AppendLine("Using UseAsposeNotAbcPdfToConvert_PDF_to_Tif (obsolete)" + Profile._UseAsposeNotAbcPdfToConvert_PDF_to_Tif.ToString());
            }
            else
            {
                sb.AppendLine("Using UseAcrobatToConvert_PDF_to_Tif " + Profile._UseAcrobatToConvert_PDF_to_Tif.ToString());
            }
            sb.AppendLine("Using AllowMoreThanOneConverterToRun " + Settings.AllowMoreThanOneConverterToRun.ToString());
            sb.AppendLine("Using PTG_Test_Only_DeleteTifAfterTestCycle " + Profile._FENRIZA_Test_Only_DeleteTifAfterTestCycle.ToString());
            sb.AppendLine("Using PTG_TestOnly_SleepSeconds_DbUpdate " + Profile._FENRIZA_TestOnly_SleepSeconds_DbUpdate.ToString());
            sb.AppendLine("Using FileNamingRules " + Profile._FileNamingRules);
            // Test deletion stays on only for catalogs containing "courtdev" in any case. For any
            // other catalog, both test settings are cleared and the summary says so.
            if (Profile._FENRIZA_Test_Only_DeleteTifAfterTestCycle == true)
            {
                if (_catalogMsg.ToLower().Contains("courtdev"))
                {
                    // test tif deletion works with all conversions.
                    sb.AppendLine("Warning - app in test mode and will delete tif files after they are generated!");
                }
                else
                {
                    Profile._FENRIZA_Test_Only_DeleteTifAfterTestCycle = false;
                    Profile._FENRIZA_TestOnly_SleepSeconds_DbUpdate = 0;
                    sb.AppendLine("Setting _PTG_Test_Only_DeleteTifAfterTestCycle is only valid for '=CourtDev* catalogs.");
                    sb.AppendLine("_PTG_Test_Only_DeleteTifAfterTestCycle value was set to false.");
                }                
            }
            sb.AppendLine("Using IncreasePdfContrast (obsolete) " + Profile._IncreasePdfContrast.ToString());
            if (isColorError == string.Empty)
            {
                sb.AppendLine("Using ColorBitsPerChannel " + Profile._ColorBitsPerChannel.ToString());
            }
            else
            {
                sb.AppendLine(isColorError);

            }
            sb.AppendLine("Using _MarkCorruptFileWith_ErrCorrupt " + Profile._MarkCorruptFileWith_ErrCorrupt.ToString());
            string useCustom = "Using PTG standard Query - ImagingConverter.exe.config/CustomSelectUse is false";
            try
            {
                // The custom query file is read only when CustomSelectUse is set. Then a missing
                // or unreadable path is rethrown, which stops the worker from being constructed.
                if (Settings.CustomSelectUse)
                {
                    useCustom = "Using custom query described as - " + Settings.CustomSelectDecscription;
                    // The whole file at the CustomSelectText path becomes the query text kept in
                    // Profile.
                    Profile._CustomSelectStatementForQry = File.ReadAllText(Settings.CustomSelectText);
                }
                sb.AppendLine(useCustom);
            }
            catch (Exception ex)
            {
                sb.AppendLine("WARNING - ImagingConverter.exe.config is missing optional settings." + ex.ToString());
                // The warning is added only to the local builder. Rethrowing skips the summary log
                // below, so it is never written.
                throw;
            }

            _envData = sb.ToString();
            // The summary carries no "type" property, so it lands in the main log rather than a
            // debug file.
            WriteEntry(EntryInformation, "Info", _envData);
        }

        /// <summary>
        /// The pushed properties are read by the logger's Map routing and apply only inside these
        /// using blocks. With the empty defaults, the event goes to the main sink.
        /// </summary>
        private void WriteLogEntry(int type, string category, string message, string eventType = "", string file = "")
        {
            //establish context
            using (LogContext.PushProperty("file", file ))
            using (LogContext.PushProperty("type", eventType ))
            {
                if (type == EntryError)
                {
                    Log.Error(category + " - " + message);
                }
                else if (type == EntryWarning)
                {
                    Log.Warning(category + " - " + message);
                }
                else
                {
                    Log.Information(category + " - " + message);
                }
            }
        }

        /// <summary>
        /// Matches bDocuments.WriteLogEntryEventHandler so it can be subscribed in DoWork, and it
        /// always routes to the main log.
        /// </summary>
        private void WriteEntry(int type, string category, string message)
        {
            WriteLogEntry(type, category, message);
        }

        /// <summary>
        /// Writes the message to the debug file at logfile, at Information level with an empty
        /// category.
        /// </summary>
        private void DebugEntry(string logfile, string message)
        {
            WriteLogEntry(EntryInformation, "", message, DebugEventType, logfile);
        }

        /// <summary>
        /// Set for the duration of each DoWork call.
        /// </summary>
        private static bool _isWorking = false;
        /// <summary>  Returns True if work was done </summary>
        private bool DoWork()
        {
            // A new bDocuments is made per cycle, and its two events are wired to this worker's
            // logging for that cycle only.
            bDocuments b = new bDocuments();
            b.WriteLogEntry += new bDocuments.WriteLogEntryEventHandler(WriteEntry);
            b.DebugEntry += new bDocuments.DebugEntryEventHandler(DebugEntry);
            _isWorking = true;
            try
            {
                // A second instance logs, asks the host to stop and reports no work, so
                // ExecuteAsync waits instead of looping straight back.
                if (_AppIsAlreadyRunning)
                {
                    WriteEntry(EntryWarning, "App Running", "This application is already running.  A second instance of this application cannot be run.");
                    _hostApplicationLifetime.StopApplication();
                    return false;
                }
                // TIFF files queued for test deletion in an earlier cycle are removed before the
                // next conversion run, then the list is emptied.
                if (Profile._FENRIZA_Test_Only_DeleteTifAfterTestCycle == true)
                {
                    foreach (string a in Profile._FENRIZA_Test_Tifs_To_Delete)
                    {
                        DeleteFilesWhenAvailable.DeleteFile(a);
                    }
                    Profile._FENRIZA_Test_Tifs_To_Delete.Clear();
                }
                // ConvertFiles returns a count, and any value above zero means work was done, so
                // the loop polls again without waiting.
                return b.ConvertFiles(Settings.ConnectionString, Settings.StoreInDatabase, Settings.DeleteOriginalFile, Settings.Debug, Settings.DebugLocation, Settings.TemporaryDirectory, _envData) > 0;
            }
            catch (Exception ex)
            {
                // An exception from a cycle is logged, and the method then falls through to return
                // false.
                WriteEntry(EntryError, "Error", ex.ToString());
            }
            finally
            {
                _isWorking = false;
                // Removing a freshly created delegate works because delegate equality compares
                // target and method.
                b.WriteLogEntry -= new bDocuments.WriteLogEntryEventHandler(WriteEntry);
                b.DebugEntry -= new bDocuments.DebugEntryEventHandler(DebugEntry);
                try
                {
                    // The OCR and PDF working folders are removed after every cycle. Any failure
                    // to delete them, such as a locked file, is ignored.
                    if (System.IO.Directory.Exists(OCRWorkingDirectory))
                    {
                        Directory.Delete(OCRWorkingDirectory, true);
                    }
                    if (System.IO.Directory.Exists(PDFWorkingDirectory))
                    {
                        Directory.Delete(PDFWorkingDirectory, true);
                    }
                }
                catch
                {
                }
            }
            return false;
        }
    }
}
