/*
 * Builds the benchmark converter host several times in one process, each time with different
 * command-line settings, and checks the values Worker's start-up leaves on the static Profile
 * class. Start builds and disposes one host per call. Each call overwrites Profile, so every group
 * of asserts has to follow the Start call it checks.
 */
using System;
using System.IO;
using System.Linq;
using Benchmark.ImageConverterService;
using ImageConversionService;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Xunit;

namespace BenchmarkImageConverterService.Tests
{
    public class WorkerStartTests
    {
        // Builds the host as Program.Main does, over the shipped appsettings.json and
        // CustomSelect.sql, with the given settings on the command line; resolving the hosted
        // service runs Worker's constructor and Load.
        private static void Start(string catalog, params string[] settings)
        {
            // Relative paths such as the settings and select files then resolve against the test
            // output folder, whatever folder the runner started in.
            Directory.SetCurrentDirectory(AppContext.BaseDirectory);
            // Each setting becomes --Settings:Name=Value. AllowMoreThanOneConverterToRun is
            // appended after the caller's settings, and the command-line provider keeps the last
            // value, so it stays true even if a caller passes it.
            var args = settings.Select(s => "--Settings:" + s)
                .Append($"--ConnectionStrings:Benchmark=Data Source=127.0.0.1,1;Initial Catalog={catalog};Encrypt=false")
                .Append("--Settings:AllowMoreThanOneConverterToRun=true").ToArray();
            using IHost host = Program.CreateHostBuilder(args).Build();
            // The host is only built and disposed, never run; resolving the hosted services is
            // what constructs the Worker.
            Assert.Single(host.Services.GetServices<IHostedService>().OfType<Worker>());
        }

        [Fact]
        public void StartRulesSetTheProfile()
        {
            Start("Benchmark", "CpuCoresToUse= All ", "ColorBitsPerChannel=8",
                "UseAsposeNotMsWordToConvert_Docf_to_Pdf=true", "UseAsposeNotAbcPdfToConvert_PDF_to_Tif=true",
                "IncreasePdfContrast=true", "PTG_Test_Only_DeleteTifAfterTestCycle=true", "PTG_TestOnly_SleepSeconds_DbUpdate=5");
            // " All " is accepted with spaces and capitals, giving every processor core.
            Assert.Equal(Environment.ProcessorCount, Profile._CPU_CoresToUse);
            Assert.Equal(8, Profile._ColorBitsPerChannel);
            // The three conversion switches come out false here even though the command line sets
            // them true.
            Assert.False(Profile._UseAsposeNotMsWordToConvert_Docf_to_Pdf);
            Assert.False(Profile._UseAsposeNotAbcPdfToConvert_PDF_to_Tif);
            Assert.False(Profile._IncreasePdfContrast);
            // The test cycle is switched off, with its sleep, on a catalog that isn't CourtDev.
            Assert.False(Profile._FENRIZA_Test_Only_DeleteTifAfterTestCycle);
            Assert.Equal(0, Profile._FENRIZA_TestOnly_SleepSeconds_DbUpdate);
            Assert.StartsWith("select top(200)", Profile._CustomSelectStatementForQry.ToLower());

            Start("CourtDev1", "CpuCoresToUse=alllessone", "ColorBitsPerChannel=2",
                "PTG_Test_Only_DeleteTifAfterTestCycle=true", "PTG_TestOnly_SleepSeconds_DbUpdate=-5");
            // "alllessone" leaves one core free but never goes below one: 8 cores give 7, and 1
            // core gives 1.
            Assert.Equal(Math.Max(Environment.ProcessorCount - 1, 1), Profile._CPU_CoresToUse);
            // A bit depth of 2 is replaced by 1.
            Assert.Equal(1, Profile._ColorBitsPerChannel);
            Assert.True(Profile._FENRIZA_Test_Only_DeleteTifAfterTestCycle);
            // A negative sleep is made positive: -5 gives 5.
            Assert.Equal(5, Profile._FENRIZA_TestOnly_SleepSeconds_DbUpdate);

            Start("Benchmark", "CpuCoresToUse=3");
            Assert.Equal(3, Profile._CPU_CoresToUse);
            // A value that is neither a number nor a keyword falls back to one core.
            Start("Benchmark", "CpuCoresToUse=many");
            Assert.Equal(1, Profile._CPU_CoresToUse);
            // "all" also falls back to one core when this extra PDF-to-TIF setting is on.
            Start("Benchmark", "CpuCoresToUse=all", "UseAcrobatToConvert_PDF_to_Tif=true");
            Assert.Equal(1, Profile._CPU_CoresToUse);

            // A custom select file that can't be read stops the start; without CustomSelectUse none is read.
            Assert.Throws<FileNotFoundException>(() => Start("Benchmark", "CustomSelectText=missing.sql"));
            Start("Benchmark", "CustomSelectUse=false", "CustomSelectText=");
        }
    }
}
