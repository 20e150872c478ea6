using System;
using System.Diagnostics;
using System.IO;
using System.Threading;

namespace pelviRen.Tests
{
    // Runs stubs/fiscal-printer.sh (or, given a program, that program) behind a pseudo-terminal linked at a port path.
    internal sealed class PrinterStandIn : IDisposable
    {
        public static readonly string Root = FindRoot(AppDomain.CurrentDomain.BaseDirectory);
        private readonly Process socat;

        public PrinterStandIn(string port, string paper, string program = null)
        {
            var start = program == null
                ? new ProcessStartInfo("bash", string.Format("{0}/stubs/fiscal-printer.sh {1} {2}", Root, port, paper))
                : new ProcessStartInfo("socat", string.Format("PTY,link={0},raw,echo=0 SYSTEM:'{1}'", port, program));
            start.UseShellExecute = false;
            File.Delete(port);
            socat = Process.Start(start);
            for (int i = 0; i < 300 && !File.Exists(port); i++) Thread.Sleep(100);
        }

        public void Dispose()
        {
            // SIGTERM, so that socat removes its link and ends the stand-in.
            Process.Start(new ProcessStartInfo("kill", socat.Id.ToString()) { UseShellExecute = false }).WaitForExit();
            socat.WaitForExit();
        }

        private static string FindRoot(string dir)
        {
            return Directory.Exists(Path.Combine(dir, "stubs")) ? dir : FindRoot(Path.GetDirectoryName(dir.TrimEnd('/')));
        }
    }
}
