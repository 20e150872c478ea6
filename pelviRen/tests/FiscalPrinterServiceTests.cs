using System;
using System.IO;
using System.Reflection;
using System.Threading;
using Xunit;

namespace pelviRen.Tests
{
    // Starts the service as mono-service does, against the printer stand-in, and stops it after the tests.
    public sealed class ServiceFixture : IDisposable
    {
        public const string Port = "/dev/ttyS92";
        public readonly string Paper = Path.GetTempFileName();
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "FiscalPrinter1");
        private readonly PrinterStandIn printer;
        private readonly FiscalPrinterService service = new FiscalPrinterService();

        public ServiceFixture()
        {
            printer = new PrinterStandIn(Port, Paper);
            // Beside the service's assembly, where My.Application.Info.DirectoryPath points when no entry assembly is set.
            File.WriteAllText(Path.Combine(Path.GetDirectoryName(typeof(FiscalPrinterService).Assembly.Location), "settings.dat"), "PortName=" + Port);
            if (Directory.Exists(Folder)) Directory.Delete(Folder, true);
            Call("OnStart", new object[] { new string[0] });
        }

        // Drops a job file into the first folder and returns its .rsp once the service has written it.
        public string RunJob(string name, params string[] lines)
        {
            string job = Path.Combine(Folder, name + ".fpp"), rsp = Path.Combine(Folder, name + ".rsp");
            File.WriteAllLines(job + ".new", lines);
            File.Move(job + ".new", job);
            for (int i = 0; i < 300 && (!File.Exists(rsp) || File.Exists(job)); i++) Thread.Sleep(100);
            return File.ReadAllText(rsp);
        }

        public void Dispose()
        {
            Call("OnStop");
            printer.Dispose();
        }

        private void Call(string method, params object[] args)
        {
            typeof(FiscalPrinterService).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(service, args);
        }
    }

    public class FiscalPrinterServiceTests : IClassFixture<ServiceFixture>
    {
        private readonly ServiceFixture service;

        public FiscalPrinterServiceTests(ServiceFixture service)
        {
            this.service = service;
        }

        [Fact]
        public void JobIsPrintedAnsweredAndBackedUp()
        {
            string rsp = service.RunJob("job", "> GetStatus", "> NonFiscalDocAddLine", ">> some text", "> LineFeed", ">> 2");

            Assert.Contains("Executing: NonFiscalDocAddLine(some text)", rsp);
            Assert.Contains("> PrinterStatus" + Environment.NewLine + ">> Status:0000", rsp);
            Assert.Contains("> FiscalStatus", rsp);
            Assert.EndsWith("Print Job 'job.fpp' Successful" + Environment.NewLine, rsp);
            Assert.Contains("some text\n\n\n", File.ReadAllText(service.Paper));
            Assert.False(File.Exists(Path.Combine(service.Folder, "job.fpp")));
            Assert.True(File.Exists(Path.Combine(service.Folder, "Backup", "job.fpp")));
            Assert.True(File.Exists(Path.Combine(service.Folder, "Backup", "job.rsp")));
        }

        [Theory]
        [InlineData("unknown", "> Bogus", "Unknown Member: Bogus", "Failed")]
        [InlineData("conversion", "> LineFeed|>> abc", "Error Processing Parameter abc:", "Failed")]
        [InlineData("printerError", "> NonFiscalDocAddLine|>> 12345678901234567890123456789012345678901", ">> InvalidField:True", "Failed")]
        [InlineData("noText", "> NonFiscalDocAddLine", "Executing: LineFeed(1)", "Successful")]
        [InlineData("params", "*** PARAMS", ">> COM Port: " + ServiceFixture.Port, "Successful")]
        public void JobEndsAsItsCommandsDo(string name, string lines, string expected, string ending)
        {
            string rsp = service.RunJob(name, lines.Split('|'));

            Assert.Contains(expected, rsp);
            Assert.EndsWith(string.Format("Print Job '{0}.fpp' {1}", name, ending) + Environment.NewLine, rsp);
        }

        [Fact]
        public void DisableSuspendsJobsUntilEnable()
        {
            Assert.Contains("Connection Suspended", service.RunJob("disable", "*** DISABLE"));
            Assert.DoesNotContain("Executing", service.RunJob("suspended", "> GetStatus"));
            Assert.Contains("Connection Restarted", service.RunJob("enable", "*** ENABLE"));
            Assert.Contains("Executing: GetStatus()", service.RunJob("enabled", "> GetStatus"));
        }
    }
}
