using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Text;
using System.Threading;

namespace pelviRen
{
    // Drives an Epson-style fiscal printer on a serial port, framing its commands as shared/protocol.md says.
    // Each command returns at once; its reply is read on a background thread, which then raises exactly one
    // of CommandCompleted, Error or Timeout.
    public class FiscalLib : IDisposable
    {
        public enum BaudRates
        {
            B1200 = 1200,
            B2400 = 2400,
            B4800 = 4800,
            B9600 = 9600,
            B19200 = 19200,
            B38400 = 38400,
            B57600 = 57600,
            B115200 = 115200
        }

        public enum FiscalPrinterModel
        {
            EPSON,
            ARGENTINE
        }

        // Marks the methods that are printer commands; Section groups them in the tester's list.
        [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
        public class FiscalMethod : Attribute
        {
            public FiscalMethod(string section)
            {
                Section = section;
            }

            public string Section { get; private set; }
        }

        public class ResponseEventArgs : EventArgs
        {
            public ResponseEventArgs(int errorCode, string response)
            {
                ErrorCode = errorCode;
                Response = response;
            }

            public int ErrorCode { get; private set; }
            public string Response { get; private set; }
        }

        public event EventHandler<ResponseEventArgs> CommandCompleted;
        public event EventHandler<ResponseEventArgs> Error;
        public event EventHandler<ResponseEventArgs> Timeout;

        private const byte STX = 0x02, ETX = 0x03, FS = 0x1C;
        private const int ErrorBit = 1 << 15;
        private const int ReplyTimeout = 2000;

        // Bit names of the two status words, by bit number, and the bits among them that are errors.
        private static readonly string[] PrinterStatusBits =
            { null, null, "PrinterError", "Offline", null, "PaperOut", null, null, "CoverOpen", null, null, null, null, null, "DrawerOpen" };
        private const int PrinterStatusErrors = 0x012C;
        private static readonly string[] FiscalStatusBits =
            { "FiscalMemoryError", "WorkingMemoryError", null, "UnknownCommand", "InvalidField", "InvalidState", "Overflow",
              "FiscalMemoryFull", "FiscalMemoryAlmostFull", null, "Fiscalized", null, null, "DocumentOpen" };
        private const int FiscalStatusErrors = 0x00FB;

        private readonly SerialPort port = new SerialPort("COM1", 9600, Parity.None, 8, StopBits.One);
        private byte sequence = 0x7F;
        private volatile bool busy;

        public FiscalLib(string settingsFile)
        {
            SettingsFile = settingsFile;
            PrinterModel = FiscalPrinterModel.EPSON;
            CommandResponse = new Dictionary<string, Dictionary<string, string>>();
        }

        public string SettingsFile { get; private set; }

        public string PortName
        {
            get { return port.PortName; }
            set { Disconnect(); port.PortName = value; }
        }

        public BaudRates BaudRate
        {
            get { return (BaudRates)port.BaudRate; }
            set { Disconnect(); port.BaudRate = (int)value; }
        }

        public Parity Parity
        {
            get { return port.Parity; }
            set { port.Parity = value; }
        }

        public StopBits StopBits
        {
            get { return port.StopBits; }
            set { port.StopBits = value; }
        }

        public FiscalPrinterModel PrinterModel { get; set; }

        public string[] PortsNames
        {
            get { return SerialPort.GetPortNames(); }
        }

        // No licence scheme ships with the driver, so it always runs as a demo.
        public bool IsLicensed
        {
            get { return false; }
        }

        public bool IsConnected
        {
            get { return port.IsOpen; }
        }

        public bool IsBusy
        {
            get { return busy; }
        }

        // The sections of the last reply; empty after a timeout or a failure with no reply.
        public Dictionary<string, Dictionary<string, string>> CommandResponse { get; private set; }

        // A missing file leaves the defaults.
        public void LoadSettings()
        {
            if (!File.Exists(SettingsFile)) return;
            foreach (string line in File.ReadAllLines(SettingsFile))
            {
                int eq = line.IndexOf('=');
                if (eq < 0) continue;
                string value = line.Substring(eq + 1).Trim();
                switch (line.Substring(0, eq).Trim())
                {
                    case "PortName": PortName = value; break;
                    case "BaudRate": BaudRate = (BaudRates)Enum.Parse(typeof(BaudRates), value); break;
                    case "Parity": Parity = (Parity)Enum.Parse(typeof(Parity), value); break;
                    case "StopBits": StopBits = (StopBits)Enum.Parse(typeof(StopBits), value); break;
                    case "PrinterModel": PrinterModel = (FiscalPrinterModel)Enum.Parse(typeof(FiscalPrinterModel), value); break;
                }
            }
        }

        public void SaveSettings()
        {
            File.WriteAllLines(SettingsFile, new[]
            {
                "PortName=" + PortName,
                "BaudRate=" + BaudRate,
                "Parity=" + Parity,
                "StopBits=" + StopBits,
                "PrinterModel=" + PrinterModel
            });
        }

        // Opens the port when it is not open; never throws.
        public bool TryConnect()
        {
            try
            {
                if (!port.IsOpen) port.Open();
            }
            catch (Exception)
            {
            }
            return IsConnected;
        }

        public void Disconnect()
        {
            port.Close();
        }

        public void Dispose()
        {
            port.Dispose();
        }

        [FiscalMethod("Printer")]
        public void GetStatus()
        {
            Send(0x2A);
        }

        [FiscalMethod("Non Fiscal Document")]
        public void NonFiscalDocAddLine(string text)
        {
            Send(0x49, text);
        }

        [FiscalMethod("Non Fiscal Document")]
        [FiscalMethod("Printer")]
        public void LineFeed(int lines)
        {
            Send(0x50, lines.ToString());
        }

        private void Send(byte command, params string[] fields)
        {
            busy = true;
            try
            {
                sequence = (byte)(sequence == 0x7F ? 0x20 : sequence + 1);
                var frame = new List<byte> { STX, sequence, command };
                foreach (string field in fields)
                {
                    frame.Add(FS);
                    frame.AddRange(Encoding.ASCII.GetBytes(field));
                }
                frame.Add(ETX);
                frame.AddRange(Encoding.ASCII.GetBytes(Bcc(frame)));

                CommandResponse.Clear();
                port.DiscardInBuffer();
                port.Write(frame.ToArray(), 0, frame.Count);
                new Thread(ReadReply) { IsBackground = true }.Start();
            }
            catch
            {
                busy = false;
                throw;
            }
        }

        private void ReadReply()
        {
            EventHandler<ResponseEventArgs> handler;
            ResponseEventArgs args;
            try
            {
                var frame = new List<byte>();
                // DC2, DC4 and anything else before STX are skipped; each byte restarts the timeout.
                while (ReadByte() != STX)
                {
                }
                frame.Add(STX);
                byte b;
                while ((b = ReadByte()) != ETX) frame.Add(b);
                frame.Add(ETX);
                string bcc = Encoding.ASCII.GetString(new[] { ReadByte(), ReadByte(), ReadByte(), ReadByte() });
                if (bcc != Bcc(frame)) throw new InvalidDataException("Bad BCC in the printer's reply");

                // SEQ and CMD, then the two status words and any further fields.
                string[] fields = Encoding.ASCII.GetString(frame.ToArray(), 1, frame.Count - 2).Split((char)FS);
                int printerStatus = Convert.ToInt32(fields[1], 16), fiscalStatus = Convert.ToInt32(fields[2], 16);
                CommandResponse["PrinterStatus"] = DecodeStatus(fields[1], printerStatus, PrinterStatusBits);
                CommandResponse["FiscalStatus"] = DecodeStatus(fields[2], fiscalStatus, FiscalStatusBits);

                if (((printerStatus | fiscalStatus) & ErrorBit) != 0)
                {
                    var errors = SetBits(printerStatus & PrinterStatusErrors, PrinterStatusBits)
                        .Concat(SetBits(fiscalStatus & FiscalStatusErrors, FiscalStatusBits));
                    handler = Error;
                    args = new ResponseEventArgs((printerStatus & ErrorBit) != 0 ? printerStatus : fiscalStatus, string.Join(", ", errors));
                }
                else
                {
                    handler = CommandCompleted;
                    args = new ResponseEventArgs(0, string.Join(",", fields.Skip(1)));
                }
            }
            catch (TimeoutException)
            {
                handler = Timeout;
                args = new ResponseEventArgs(-1, string.Format("No reply from the printer within {0} ms", ReplyTimeout));
            }
            catch (Exception ex)
            {
                CommandResponse.Clear();
                handler = Error;
                args = new ResponseEventArgs(-1, ex.Message);
            }

            try
            {
                if (handler != null) handler(this, args);
            }
            catch (Exception)
            {
            }
            finally
            {
                busy = false;
            }
        }

        // Waits for the next byte for at most the reply timeout. SerialPort.ReadTimeout is not used: Mono restarts
        // its wait whenever the thread is interrupted, as a garbage collection does, so it may never run out.
        private byte ReadByte()
        {
            var waited = Stopwatch.StartNew();
            while (port.BytesToRead == 0)
            {
                if (waited.ElapsedMilliseconds > ReplyTimeout) throw new TimeoutException();
                Thread.Sleep(10);
            }
            return (byte)port.ReadByte();
        }

        private static Dictionary<string, string> DecodeStatus(string hex, int word, string[] bitNames)
        {
            var section = new Dictionary<string, string> { { "Status", hex } };
            for (int bit = 0; bit < bitNames.Length; bit++)
            {
                if (bitNames[bit] != null) section[bitNames[bit]] = ((word >> bit & 1) != 0).ToString();
            }
            return section;
        }

        private static IEnumerable<string> SetBits(int word, string[] bitNames)
        {
            return bitNames.Where((name, bit) => (word >> bit & 1) != 0);
        }

        // The sum of every byte from STX to ETX, modulo 65536, as 4 upper-case hex characters.
        private static string Bcc(IEnumerable<byte> frame)
        {
            return (frame.Sum(b => b) & 0xFFFF).ToString("X4");
        }
    }
}
