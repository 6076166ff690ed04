/*
 * Hosts the conversion worker as a Windows service. Main pins the working directory to the
 * executable's folder, then builds and runs a default host with the worker registered as a hosted
 * service and with its event log and service names set. Any exception during startup or run is
 * written to the Windows event log instead of being rethrown.
 */
using ImageConversionService;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging.EventLog;
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;

namespace Benchmark.ImageConverterService
{
    public class Program
    {       

        public static void Main(string[] args)
        {
            try
            {
                // Pinning the current directory keeps relative paths, including the configuration
                // files the default builder loads, next to the executable rather than where the
                // service host launched the process.
                Directory.SetCurrentDirectory(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location));
                CreateHostBuilder(args).Build().Run();
            }
            catch (Exception ex)
            {
                // Write to event log if an unhandled exception occurs during bootstrapping
                EventLog.WriteEntry("BenchmarkImageConverter", ex.ToString(), EventLogEntryType.Error);
            }
        }

        public static IHostBuilder CreateHostBuilder(string[] args) =>
           Host.CreateDefaultBuilder(args)
               .ConfigureAppConfiguration((context, config) =>
               {
               })
               .ConfigureServices((hostContext, services) =>
               {
                   // Event log output from the default logging setup uses this log name and
                   // source.
                   services.AddHostedService<Worker>().Configure<EventLogSettings>(config =>
                   {
                       config.LogName = "Benchmark Image Converter";
                       config.SourceName = "Benchmark Image Converter";
                   });
               })
               .UseWindowsService(configure =>
               {
                   configure.ServiceName = "Benchmark Image Converter";
               });
    }
}
