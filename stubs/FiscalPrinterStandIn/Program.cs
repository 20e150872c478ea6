// Stand-in for the fiscal printer, a device that is not rebuilt here. It reads frames of shared/protocol.md
// on stdin and answers each on stdout; stubs/fiscal-printer.sh puts it behind a pseudo-terminal.
// Its paper is the file named on its command line, else stderr.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

static class Program
{
    const byte STX = 0x02, ETX = 0x03, FS = 0x1C;
    const int UnknownCommand = 1 << 3, InvalidField = 1 << 4, ErrorBit = 1 << 15;

    static void Main(string[] args)
    {
        Stream input = Console.OpenStandardInput(), output = Console.OpenStandardOutput();
        TextWriter paper = args.Length > 0 ? new StreamWriter(args[0], true) { AutoFlush = true } : Console.Error;
        int b;
        while ((b = input.ReadByte()) >= 0)
        {
            if (b != STX) continue;
            var frame = new List<byte> { STX };
            while ((b = input.ReadByte()) >= 0 && b != ETX) frame.Add((byte)b);
            frame.Add(ETX);
            var bcc = new StringBuilder();
            while (bcc.Length < 4 && (b = input.ReadByte()) >= 0) bcc.Append((char)b);
            if (frame.Count < 4 || bcc.ToString() != Bcc(frame)) continue;

            string[] fields = Encoding.ASCII.GetString(frame.ToArray(), 3, frame.Count - 4).Split((char)FS).Skip(1).ToArray();
            int fiscalStatus = 0;
            switch (frame[2])
            {
                case 0x2A:
                    break;
                case 0x49:
                    if (fields.Length < 1 || fields[0].Length > 40) fiscalStatus |= InvalidField;
                    else paper.WriteLine(fields[0]);
                    break;
                case 0x50:
                    int lines;
                    if (fields.Length < 1 || !int.TryParse(fields[0], out lines) || lines < 1 || lines > 99) fiscalStatus |= InvalidField;
                    else for (int i = 0; i < lines; i++) paper.WriteLine();
                    break;
                default:
                    fiscalStatus |= UnknownCommand;
                    break;
            }
            if (fiscalStatus != 0) fiscalStatus |= ErrorBit;

            var reply = new List<byte> { STX, frame[1], frame[2] };
            reply.AddRange(Encoding.ASCII.GetBytes(string.Format("{0}{1:X4}{0}{2:X4}", (char)FS, 0, fiscalStatus)));
            reply.Add(ETX);
            reply.AddRange(Encoding.ASCII.GetBytes(Bcc(reply)));
            output.Write(reply.ToArray(), 0, reply.Count);
            output.Flush();
        }
    }

    static string Bcc(IEnumerable<byte> frame)
    {
        return (frame.Sum(x => x) & 0xFFFF).ToString("X4");
    }
}
