using System;
using System.IO;
using System.IO.Ports;
using System.Threading;
using Xunit;

namespace pelviRen.Tests
{
    public class FiscalLibTests
    {
        private const string Port = "/dev/ttyS91";

        // Sends one command and waits until the library is no longer busy; returns the event raised and its arguments.
        private static string Run(FiscalLib fLib, Action command, out FiscalLib.ResponseEventArgs args)
        {
            string raised = null;
            FiscalLib.ResponseEventArgs received = null;
            fLib.CommandCompleted += (s, e) => { raised = "CommandCompleted"; received = e; };
            fLib.Error += (s, e) => { raised = "Error"; received = e; };
            fLib.Timeout += (s, e) => { raised = "Timeout"; received = e; };
            Assert.True(fLib.TryConnect());
            command();
            for (int i = 0; i < 500 && fLib.IsBusy; i++) Thread.Sleep(10);
            Assert.False(fLib.IsBusy);
            args = received;
            return raised;
        }

        [Fact]
        public void ReplyIsDecodedIntoCommandResponse()
        {
            using (new PrinterStandIn(Port, Path.GetTempFileName()))
            using (var fLib = new FiscalLib("none") { PortName = Port })
            {
                FiscalLib.ResponseEventArgs args;
                Assert.Equal("CommandCompleted", Run(fLib, fLib.GetStatus, out args));
                Assert.Equal(new[] { "PrinterStatus", "FiscalStatus" }, fLib.CommandResponse.Keys);
                Assert.Equal("0000", fLib.CommandResponse["FiscalStatus"]["Status"]);
                Assert.Equal("False", fLib.CommandResponse["PrinterStatus"]["PaperOut"]);
                Assert.Equal(11, fLib.CommandResponse["FiscalStatus"].Count);
            }
        }

        [Fact]
        public void ErrorBitRaisesError()
        {
            string paper = Path.GetTempFileName();
            using (new PrinterStandIn(Port + "e", paper))
            using (var fLib = new FiscalLib("none") { PortName = Port + "e" })
            {
                FiscalLib.ResponseEventArgs args;
                Assert.Equal("Error", Run(fLib, () => fLib.NonFiscalDocAddLine(new string('x', 41)), out args));
                Assert.Equal(0x8010, args.ErrorCode);
                Assert.Equal("InvalidField", args.Response);
                Assert.Equal("True", fLib.CommandResponse["FiscalStatus"]["InvalidField"]);
                Assert.Equal("", File.ReadAllText(paper));
            }
        }

        [Fact]
        public void SilentDeviceRaisesTimeout()
        {
            using (new PrinterStandIn(Port + "t", null, "cat >/dev/null"))
            using (var fLib = new FiscalLib("none") { PortName = Port + "t" })
            {
                FiscalLib.ResponseEventArgs args;
                Assert.Equal("Timeout", Run(fLib, fLib.GetStatus, out args));
                Assert.Empty(fLib.CommandResponse);
            }
        }

        [Fact]
        public void TryConnectFailsOnMissingPort()
        {
            using (var fLib = new FiscalLib("none") { PortName = "/dev/ttyS_missing" })
            {
                Assert.False(fLib.TryConnect());
                Assert.False(fLib.IsConnected);
            }
        }

        [Fact]
        public void SettingsSurviveSaveAndLoad()
        {
            string file = Path.GetTempFileName();
            var saved = new FiscalLib(file)
            {
                PortName = "/dev/ttyS7",
                BaudRate = FiscalLib.BaudRates.B19200,
                Parity = Parity.Even,
                StopBits = StopBits.Two,
                PrinterModel = FiscalLib.FiscalPrinterModel.ARGENTINE
            };
            saved.SaveSettings();

            var loaded = new FiscalLib(file);
            loaded.LoadSettings();
            Assert.Equal("/dev/ttyS7", loaded.PortName);
            Assert.Equal(FiscalLib.BaudRates.B19200, loaded.BaudRate);
            Assert.Equal(Parity.Even, loaded.Parity);
            Assert.Equal(StopBits.Two, loaded.StopBits);
            Assert.Equal(FiscalLib.FiscalPrinterModel.ARGENTINE, loaded.PrinterModel);
        }
    }
}
