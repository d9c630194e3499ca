/*
 * Runs as a hosted background service whose loop only idles until shutdown. It logs the entry
 * assembly's version at start and runs Program's cleanup on stop.
 */
using System;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Hosting;

namespace Broker
{
    public class Worker : BackgroundService
    {
        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            try
            {
                while (!stoppingToken.IsCancellationRequested)
                {
                    // On shutdown, Delay throws TaskCanceledException, which the catch below logs
                    // at error level before the method ends.
                    await Task.Delay(5000, stoppingToken);
                }
            }
            catch (Exception ex)
            {
                Logger.Log.Error("ExecuteAsync exception", ex);
            }
        }

        public override async Task StartAsync(CancellationToken stoppingToken)
        {
            Logger.Log.Debug("Service starting");

            var version = Assembly.GetEntryAssembly().GetName().Version;
            // Only the major, minor and build parts of the version are logged; the revision is
            // left out.
            Logger.Log.Debug(string.Format("Service version: {0}.{1}.{2}", version.Major, version.Minor, version.Build));

            await base.StartAsync(stoppingToken);

            Logger.Log.Debug("Service started");
        }

        public override async Task StopAsync(CancellationToken stoppingToken)
        {
            Logger.Log.Debug("Service shutting down");

            // Program.Dispose completes before base.StopAsync cancels the token that ends
            // ExecuteAsync.
            await Program.Dispose();

            await base.StopAsync(stoppingToken);

            Logger.Log.Debug("Service shut down");
        }
    }
}
