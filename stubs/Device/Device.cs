// Stand-in for the fiscal printer, a device that is not rebuilt here: a plain program on the far end
// of the virtual serial cable that prints to a tape file and answers in one of two protocols,
// "bravo" or "ecr" (stubs/README.md gives both).
// Usage: Device.exe CABLE-END bravo|ecr TAPE [paper-end|printer-detached|memory-detached|memory-full|fatal|busy]
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace Device
{
    class Program
    {
        const byte STX = 2, ETX = 3, EOT = 4, ENQ = 5, ACK = 6, DC2 = 18, NAK = 21, ETB = 23;
        static readonly Encoding Cp1251 = Encoding.GetEncoding(1251);
        static readonly string[] Conditions = { "paper-end", "printer-detached", "memory-detached", "memory-full", "fatal" };
        static Stream input, output;
        static string tape;
        static int condition;

        static void Main(string[] args)
        {
            input = new FileStream(args[0], FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1);
            output = new FileStream(args[0], FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1);
            tape = args[2];
            condition = args.Length > 3 ? Array.IndexOf(Conditions, args[3]) + 1 : 0;
            if (args[1] == "bravo") Bravo(args.Length > 3 && args[3] == "busy"); else new Ecr().Serve();
        }

        static byte Next()
        {
            int b = input.ReadByte();
            if (b < 0) Environment.Exit(0);
            return (byte)b;
        }

        static void Send(byte[] bytes)
        {
            output.Write(bytes, 0, bytes.Length);
            output.Flush();
        }

        static void Print(string text)
        {
            File.AppendAllText(tape, text + "\n", new UTF8Encoding(false));
        }

        static string Amount(decimal value) { return value.ToString("0.00", CultureInfo.InvariantCulture); }

        // ENQ is answered ACK and EOT with EOT; a frame STX text ETX|ETB and four hex digits is
        // answered ACK when the digits are the checksum of text and terminator, NAK otherwise. Every
        // answer is NAK while the printer is in a condition; when busy, DC2 comes before it in the same write.
        static void Bravo(bool busy)
        {
            while (true)
            {
                byte b = Next();
                byte answer;
                if (b == ENQ || b == EOT)
                {
                    Print(b == ENQ ? "ENQ" : "EOT");
                    answer = b == ENQ ? ACK : EOT;
                }
                else if (b == STX)
                {
                    List<byte> frame = new List<byte>();
                    do frame.Add(Next()); while (frame.Last() != ETX && frame.Last() != ETB);
                    string checksum = Cp1251.GetString(new[] { Next(), Next(), Next(), Next() });
                    Print(Cp1251.GetString(frame.ToArray(), 0, frame.Count - 1) + " " + checksum);
                    int crc = 0;
                    for (int i = 0; i < frame.Count; i++) crc ^= frame[i] << (i % 9);
                    answer = checksum == crc.ToString("X4") ? ACK : NAK;
                }
                else continue;
                Send(busy ? new[] { DC2, answer } : new[] { condition == 0 ? answer : NAK });
            }
        }

        class Refused : Exception
        {
            // Status byte 0's flag: 0x01 command refused, 0x02 unknown command.
            public readonly byte Flag;
            public Refused(string reason, byte flag = 0x01) : base(reason) { Flag = flag; }
        }

        class Totals
        {
            public int Fiscal, Refund;
            // Per VAT group A..D: sales, refunds, Macedonian sales, Macedonian refunds.
            public decimal[,] Turnover = new decimal[4, 4];
            public decimal Oil;

            public void Add(Totals other)
            {
                Fiscal += other.Fiscal;
                Refund += other.Refund;
                for (int g = 0; g < 4; g++)
                    for (int k = 0; k < 4; k++) Turnover[g, k] += other.Turnover[g, k];
                Oil += other.Oil;
            }

            public static decimal Vat(decimal turnover, int group)
            {
                decimal rate = new decimal[] { 18, 5, 0, 10 }[group];
                return Math.Round(turnover * rate / (100 + rate), 2);
            }

            public void Print(string title)
            {
                Program.Print(title);
                Program.Print("FISCAL RECEIPTS " + Fiscal + "  REFUND RECEIPTS " + Refund);
                for (int g = 0; g < 4; g++)
                    Program.Print("ABCD"[g] + " SALES " + Amount(Turnover[g, 0]) + "  REFUNDS " + Amount(Turnover[g, 1])
                        + "  VAT " + Amount(Vat(Turnover[g, 0], g)) + "  REFUNDED VAT " + Amount(Vat(Turnover[g, 1], g)));
                Program.Print("MARKED MINERAL OIL " + Oil.ToString("0.000", CultureInfo.InvariantCulture));
            }
        }

        class Item
        {
            public int Group;
            public decimal Amount, Quantity;
            public bool Macedonian, Oil;
        }

        // Frames STX command data ETX, answered STX data 0x04 six-status-bytes ETX.
        class Ecr
        {
            Totals day = new Totals();
            readonly List<KeyValuePair<DateTime, Totals>> memory = new List<KeyValuePair<DateTime, Totals>>();
            readonly List<Item> items = new List<Item>();
            int receiptNumber;
            int openKind = -1;
            bool dayOpen;

            public void Serve()
            {
                while (true)
                {
                    while (Next() != STX) { }
                    char command = (char)Next();
                    List<byte> data = new List<byte>();
                    for (byte b = Next(); b != ETX; b = Next()) data.Add(b);
                    byte[] status = { 0x80, 0x80, 0x80, 0x80, 0x80, 0x80 };
                    string reply;
                    try
                    {
                        reply = Handle(command, Cp1251.GetString(data.ToArray()).Split('\t'));
                    }
                    catch (Exception e)
                    {
                        Refused refusal = e as Refused ?? new Refused("bad data");
                        reply = refusal.Message;
                        status[0] |= refusal.Flag;
                        Print("REFUSED " + command + ": " + reply);
                    }
                    status[1] |= (byte)((openKind >= 0 ? 0x01 : 0) | (dayOpen ? 0x02 : 0));
                    // Conditions 1 to 5 set flag 0x01, 0x02 of byte 2, then of byte 3, then 0x01 of byte 4.
                    if (condition > 0) status[(condition + 3) / 2] |= (byte)(condition % 2 == 1 ? 0x01 : 0x02);
                    List<byte> answer = new List<byte> { STX };
                    answer.AddRange(Cp1251.GetBytes(reply));
                    answer.Add(EOT);
                    answer.AddRange(status);
                    answer.Add(ETX);
                    Send(answer.ToArray());
                }
            }

            static decimal Number(string text) { return decimal.Parse(text, CultureInfo.InvariantCulture); }

            static DateTime Date(string text) { return DateTime.ParseExact(text, "ddMMyy", CultureInfo.InvariantCulture); }

            string Handle(char command, string[] fields)
            {
                switch (command)
                {
                    case 'S':
                        int kind = int.Parse(fields[0]);
                        Item item = new Item { Group = "ABCD".IndexOf(fields[2]), Quantity = Number(fields[4]), Macedonian = fields[5] == "1", Oil = fields[6] == "1" };
                        if (kind < 0 || kind > 1 || item.Group < 0 || fields[2].Length != 1) throw new Refused("bad data");
                        if (openKind >= 0 && openKind != kind) throw new Refused("a receipt of the other kind is open");
                        if (openKind < 0)
                        {
                            openKind = kind;
                            receiptNumber++;
                            Print((kind == 0 ? "FISCAL RECEIPT " : "REFUND RECEIPT ") + receiptNumber);
                        }
                        item.Amount = Math.Round(Number(fields[3]) * item.Quantity, 2);
                        items.Add(item);
                        dayOpen = true;
                        Print(fields[1] + "  " + fields[2] + "  " + fields[3] + " x " + fields[4] + " = " + Amount(item.Amount)
                            + (item.Macedonian ? "  MK" : "") + (item.Oil ? "  MARKED OIL" : ""));
                        return "";
                    case 'T':
                        if (openKind < 0) throw new Refused("no receipt open");
                        if (fields[0] != "G" && fields[0] != "K") throw new Refused("bad data");
                        Print("TOTAL " + Amount(Unpaid()));
                        Print((fields[0] == "G" ? "CASH " : "CARD ") + Amount(Number(fields[1])));
                        foreach (Item paid in items)
                        {
                            day.Turnover[paid.Group, openKind] += paid.Amount;
                            if (paid.Macedonian) day.Turnover[paid.Group, 2 + openKind] += paid.Amount;
                            if (paid.Oil && openKind == 0) day.Oil += paid.Quantity;
                        }
                        if (openKind == 0) day.Fiscal++; else day.Refund++;
                        CloseReceipt();
                        return "";
                    case 'C':
                        Print("RECEIPT CANCELLED");
                        CloseReceipt();
                        return "";
                    case 'N':
                        Print(string.Join(" ", fields));
                        return "";
                    case 'I':
                    case 'O':
                        Print((command == 'I' ? "CASH IN " : "CASH OUT ") + Amount(Number(fields[0])));
                        return "";
                    case 'Z':
                        if (openKind >= 0) throw new Refused("a receipt is open");
                        day.Print("Z REPORT " + DateTime.Today.ToString("dd.MM.yy"));
                        memory.Add(new KeyValuePair<DateTime, Totals>(DateTime.Today, day));
                        day = new Totals();
                        receiptNumber = 0;
                        dayOpen = false;
                        return "";
                    case 'X':
                        day.Print("X REPORT");
                        return "";
                    case 'P':
                    case 'D':
                        DateTime from = Date(fields[0]), to = Date(fields[1]);
                        Print((command == 'P' ? "PERIODIC REPORT " : "DETAILED PERIODIC REPORT ") + fields[0] + "-" + fields[1]);
                        Totals sum = new Totals();
                        foreach (KeyValuePair<DateTime, Totals> report in memory.Where(r => r.Key >= from && r.Key <= to))
                        {
                            if (command == 'D') report.Value.Print("Z REPORT " + report.Key.ToString("dd.MM.yy"));
                            sum.Add(report.Value);
                        }
                        sum.Print("PERIOD TOTAL");
                        return "";
                    case 'Y':
                        Print("DATE AND TIME");
                        return DateTime.Now.ToString("dd.MM.yy\tHH:mm:ss", CultureInfo.InvariantCulture);
                    case 'R':
                        Print("RECEIPT TOTALS");
                        return receiptNumber + "\t" + Amount(Unpaid());
                    case 'L':
                        Print("DAILY TOTALS");
                        List<string> reply = new List<string> { day.Fiscal.ToString(), day.Refund.ToString() };
                        for (int g = 0; g < 4; g++)
                            for (int k = 0; k < 8; k++)
                                reply.Add(Amount(k < 4 ? day.Turnover[g, k] : Totals.Vat(day.Turnover[g, k - 4], g)));
                        reply.Add(day.Oil.ToString("0.000", CultureInfo.InvariantCulture));
                        return string.Join("\t", reply);
                    default:
                        throw new Refused("unknown command", 0x02);
                }
            }

            decimal Unpaid() { return items.Sum(i => i.Amount); }

            void CloseReceipt()
            {
                openKind = -1;
                items.Clear();
            }
        }
    }
}
