/*
 * Shows lockscreen notifications on Windows by starting a lockscreen executable through a launcher
 * program and keeping track of the one process it started. The static constructor sets the default
 * install paths, and LoadSettingsFromFile may then override Enabled, Path and Exe. FinishSettings
 * derives the file paths from these and turns Enabled off if either executable is missing. Notify
 * serializes launches under Lock: it first calls Clear, which kills lockscreen processes by name
 * and the tracked process, then starts a new process and logs its output. Process_Exited clears
 * the shared Process field when the tracked process ends.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text.Json;
using System.Threading.Tasks;

namespace Broker
{
    public static class Lockscreen
    {
        /// <summary>
        /// Holds the process Notify last started. Notify, Clear and Process_Exited all share it,
        /// and it is null when no process is tracked.
        /// </summary>
        private static Process Process;

        private static string PaexecFilename;
        private static string LockscreenExeFilename;
        private static string LockscreenProcessName;

        public static string Path { get; private set; }
        public static string Exe { get; private set; }

        private static readonly object Lock = new object();

        /// <summary>
        /// Starts as false, so the static constructor's call to FinishSettings only derives paths.
        /// Only LoadSettingsFromFile can turn it on, and FinishSettings can turn it off again.
        /// </summary>
        public static bool Enabled { get; private set; } = false;

        /// <summary>
        /// Clear does nothing until the settings have been finished at least once.
        /// </summary>
        private static bool Loaded = false;

        static Lockscreen()
        {
            Path = System.IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles),
            "MeldaLor",
            "Desktop Notification Client");

            Exe = "MeldaLor Revolution DNC Lockscreen.exe";

            FinishSettings();
        }

        /// <summary>
        /// Keys that are absent or set to JSON null keep their current values. GetBoolean and
        /// GetString throw InvalidOperationException when a present value is of the wrong kind.
        /// </summary>
        public static void LoadSettingsFromFile(JsonElement settings)
        {
            // Only runs on Windows
            if (!RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                // Off Windows, nothing is read or checked, but Loaded is still set.
                Loaded = true;
                return;
            }

            if (settings.TryGetProperty("Enabled", out var enabledElement) && enabledElement.ValueKind != JsonValueKind.Null)
            {
                Enabled = enabledElement.GetBoolean();
            }

            if (settings.TryGetProperty("Path", out var pathElement) && pathElement.ValueKind != JsonValueKind.Null)
            {
                Path = pathElement.GetString();
            }

            if (settings.TryGetProperty("Exe", out var exeElement) && exeElement.ValueKind != JsonValueKind.Null)
            {
                Exe = exeElement.GetString();
            }

            FinishSettings();
        }

        private static void FinishSettings()
        {
            LockscreenExeFilename = System.IO.Path.Combine(Path, "Lockscreen", Exe);
            // Exe must contain ".exe", because the process name is the text before its last
            // occurrence; for example, "App.exe" gives "App". Without it, LastIndexOf returns -1
            // and Substring throws.
            LockscreenProcessName = Exe.Substring(0, Exe.LastIndexOf(".exe"));
            // The lockscreen executable is expected in a Lockscreen subfolder of Path, and the
            // launcher in a Broker subfolder.
            PaexecFilename = System.IO.Path.Combine(Path, "Broker", "paexec.exe");

            // Each file is checked separately, so either one missing disables the feature and logs
            // its own error.
            if (Enabled)
            {
                if (!File.Exists(PaexecFilename))
                {
                    Logger.Log.Error("Lockscreen set to enabled but paexec file not found");
                    Enabled = false;
                }

                if (!File.Exists(LockscreenExeFilename))
                {
                    Logger.Log.Error("Lockscreen set to enabled but lockscreen file not found");
                    Enabled = false;
                }
            }

            Logger.Log.Info("Lockscreen notifications " + (Enabled ? "" : "not ") + "enabled");

            Loaded = true;
        }

        public static void Clear()
        {
            if (!Loaded || !Enabled)
            {
                return;
            }

            // Matching is by substring of the process name, so every process whose name contains
            // LockscreenProcessName is killed, not only the one this class started.
            foreach (var process in Process.GetProcesses())
            {
                if (process.ProcessName.Contains(LockscreenProcessName))
                {
                    Kill(process);
                }
            }

            var tracked = Process;
            if (tracked != null)
            {
                // The kills are not awaited, so the tracked process gets up to 3000 ms to exit
                // before a second kill is issued.
                if (!tracked.WaitForExit(3000))
                {
                    Kill(tracked);
                }

                // Once the field no longer equals this process, a later Exited event for it leaves
                // the field unchanged.
                Process = null;
            }
        }

        private static void Kill(Process process)
        {
            try
            {
                // The kill runs on a thread-pool task, so Kill returns before the process has
                // ended.
                Task.Run(() =>
                {
                    // Passing entireProcessTree also ends any child processes the launcher
                    // started.
                    process?.Kill(entireProcessTree: true);
                });
            }
            catch (Exception ex)
            {
                // The "no process" error is expected when the process has already gone, so it is
                // not logged.
                if (!ex.Message.Contains("No process is associated with this object"))
                {
                    Logger.Log.Warn("Unable to kill process", ex);
                }
            }
        }

        /// <summary>
        /// Returns true only when the launcher process started. notificationPath and
        /// priorityThreshold are passed to the lockscreen executable on its command line.
        /// </summary>
        public static bool Notify(string notificationPath, string name, int priorityThreshold)
        {
            if (!Enabled)
            {
                Logger.Log.Warn("Lockscreen Notify called but feature not enabled");
                return false;
            }

            try
            {
                lock (Lock)
                {
                    Logger.Log.Debug("Lockscreen Notify called for " + name);

                    // Clear runs first so that at most one lockscreen started here stays alive,
                    // and Lock keeps concurrent Notify calls from interleaving their clear and
                    // start steps.
                    Clear();

                    Process = new Process();

                    // Both streams must be redirected for BeginOutputReadLine and
                    // BeginErrorReadLine below to work.
                    Process.StartInfo.RedirectStandardOutput = true;
                    Process.StartInfo.RedirectStandardError = true;

                    Process.StartInfo.FileName = PaexecFilename;

                    // Both paths are quoted so that spaces, such as those in the default install
                    // folder, survive; the threshold is passed as a bare number.
                    Process.StartInfo.Arguments = string.Format("-accepteula -s -x \"{0}\" \"{1}\" {2}",
                        LockscreenExeFilename, notificationPath, priorityThreshold);

                    // Without EnableRaisingEvents, the Exited handler would never run and the
                    // field would only be cleared by the next Clear.
                    Process.EnableRaisingEvents = true;
                    // The handler passes the sender rather than the field, so Process_Exited can
                    // tell whether the exiting process is still the tracked one.
                    Process.Exited += (object e, EventArgs a) => { Process_Exited((Process)e); };
                    Process.ErrorDataReceived += (object e, DataReceivedEventArgs a) => { Process_Output(a); };
                    Process.OutputDataReceived += (object e, DataReceivedEventArgs a) => { Process_Output(a); };

                    var result = Process.Start();

                    // The null-conditional covers the case where Process_Exited has already set
                    // the field to null because the process ended right after starting.
                    Process?.BeginOutputReadLine();
                    Process?.BeginErrorReadLine();

                    if (result)
                    {
                        Logger.Log.Debug("Lockscreen process started");
                    }
                    else
                    {
                        Logger.Log.Warn("Lockscreen process not started");
                    }

                    return result;
                }
            }
            catch (Exception ex)
            {
                Logger.Log.Error("Unable to start process", ex);
                // After a failed start there is no process to track.
                Process = null;
            }

            return false;
        }

        /// <summary>
        /// Runs on an event thread, outside Lock. It forgets the process only while that is still
        /// the tracked one, so a newer one that Notify started stays tracked.
        /// </summary>
        private static void Process_Exited(Process exited)
        {
            var exit = 0;
            // Reading ExitCode can throw when the code is unavailable, and in that case 0 is
            // logged.
            try
            {
                exit = exited.ExitCode;
            }
            catch { }
            Logger.Log.Debug("Process exited " + exit);

            System.Threading.Interlocked.CompareExchange(ref Process, null, exited);
        }

        private static void Process_Output(DataReceivedEventArgs e)
        {
            // Data is null when a stream closes, and it is then logged as an empty line.
            Logger.Log.Debug(e?.Data ?? "");
        }
    }
}
