// Replacement for Accent.Ecr, the register maker's library ("Ecr DLL"), which can't be had here: only
// the members ecrprint calls, speaking the "ecr" protocol of the device stand-in (stubs/README.md).
using System.Collections.Generic;
using System.IO.Ports;
using System.Text;

namespace Accent.Ecr
{
    public enum EcrResultStatus
    {
        STATUS_OK = 0,
        STATUS_COMMAND_REFUSED = 1,
        STATUS_TIMEOUT = 2
    }

    public class EcrResult
    {
        public byte[] Data { get; set; } = new byte[0];
        /// <summary>The reply's six status bytes; none when no complete reply came.</summary>
        public byte[] Status { get; set; } = new byte[0];
        public EcrResultStatus ResultStatus { get; set; }
    }

    public static class EcrTranslator
    {
        private static readonly Encoding Cp1251 = Encoding.GetEncoding(1251);

        public static byte ConvertCp1251CharToByte(char c)
        {
            return Cp1251.GetBytes(new[] { c })[0];
        }

        public static byte[] ConvertCp1251ToCyrillicByteArray(string text)
        {
            return Cp1251.GetBytes(text);
        }

        public static string ConvertByteArrayToCp1251String(byte[] data)
        {
            return Cp1251.GetString(data);
        }
    }

    public class Ecr
    {
        private const byte STX = 0x02, ETX = 0x03, STATUS_FOLLOWS = 0x04;
        private readonly SerialPort port;

        public Ecr(string portName, int baudRate)
        {
            port = new SerialPort(portName, baudRate) { ReadTimeout = 3000 };
        }

        public static string GetVersion()
        {
            return typeof(Ecr).Assembly.GetName().Version.ToString();
        }

        public void OpenPort()
        {
            port.Open();
        }

        public void ClosePort()
        {
            port.Close();
        }

        public EcrResult WriteCommand(byte command, string data)
        {
            return WriteCommand(command, EcrTranslator.ConvertCp1251ToCyrillicByteArray(data));
        }

        /// <summary>Sends STX, command, data, ETX and reads the reply STX, data, 0x04, six status bytes, ETX.</summary>
        public EcrResult WriteCommand(byte command, byte[] data)
        {
            List<byte> request = new List<byte> { STX, command };
            request.AddRange(data);
            request.Add(ETX);
            port.DiscardInBuffer();
            port.Write(request.ToArray(), 0, request.Count);

            EcrResult result = new EcrResult();
            try
            {
                while (port.ReadByte() != STX) { }
                List<byte> reply = new List<byte>();
                for (int b = port.ReadByte(); b != STATUS_FOLLOWS; b = port.ReadByte()) reply.Add((byte)b);
                byte[] status = new byte[6];
                for (int i = 0; i < status.Length; i++) status[i] = (byte)port.ReadByte();
                port.ReadByte();
                result.Data = reply.ToArray();
                result.Status = status;
                // Status byte 0: 0x01 command refused, 0x02 unknown command.
                result.ResultStatus = (status[0] & 0x03) != 0 ? EcrResultStatus.STATUS_COMMAND_REFUSED : EcrResultStatus.STATUS_OK;
            }
            catch (System.TimeoutException)
            {
                result.ResultStatus = EcrResultStatus.STATUS_TIMEOUT;
            }
            return result;
        }
    }
}
