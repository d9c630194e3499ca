/*
 * Runs the broker's DHCP discovery for real. It creates the namespaces, starts the responder in
 * dnc-srv with two addresses and runs the probe in dnc-cli. The probe's printed output must list
 * exactly those addresses. The finally block kills the responder and removes the namespaces even
 * when an assert fails.
 */
using System.Diagnostics;
using System.IO;
using Xunit;

namespace Broker.Tests
{
    /// <summary>
    /// DHCP discovery for real, between two network namespaces made by scripts/netns.sh, so its
    /// broadcasts never leave them. Needs root and iproute2; fails with the reason otherwise.
    /// </summary>
    public class DhcpNamespaceTests
    {
        /// <summary>
        /// Stdout is read to its end before stderr, and the two are joined. With wait false, the
        /// process is started but neither read nor awaited.
        /// </summary>
        private static (int code, string output) Run(string command, string arguments, bool wait = true)
        {
            var process = Process.Start(new ProcessStartInfo(command, arguments) { WorkingDirectory = Services.Root, RedirectStandardOutput = true, RedirectStandardError = true });
            if (!wait) return (0, "");
            var output = process.StandardOutput.ReadToEnd() + process.StandardError.ReadToEnd();
            process.WaitForExit();
            return (process.ExitCode, output);
        }

        [Fact]
        public void GetServersReturnsTheRespondersAddressesInsideTheNamespace()
        {
            var up = Run("bash", "scripts/netns.sh up");
            Assert.True(up.code == 0, "cannot make the network namespaces: " + up.output);
            var responder = Process.Start(new ProcessStartInfo("ip", "netns exec dnc-srv dotnet " + Path.Combine(Services.Root, "stubs/DhcpResponder/bin/Debug/net10.0/DhcpResponder.dll") + " 10.213.0.1,10.213.0.7")
                { RedirectStandardOutput = true });
            try
            {
                // Blocks until the responder prints its first line, so it is bound to port 67
                // before the probe broadcasts.
                Assert.StartsWith("answering", responder.StandardOutput.ReadLine());
                var probe = Run("ip", "netns exec dnc-cli dotnet " + Path.Combine(Services.Root, "tests/DhcpProbe/bin/Debug/net10.0/DhcpProbe.dll"));
                // Expects the addresses in the order given to the responder, each ending in "\n".
                Assert.Equal("10.213.0.1\n10.213.0.7\n", probe.output);
            }
            finally
            {
                // Kill(true) takes down the whole process tree, including the dotnet process
                // started by ip netns exec.
                responder.Kill(true);
                Run("bash", "scripts/netns.sh down");
            }
        }
    }
}
