// Modbus TCP framing shared by the HslCommunication and NModbus stand-ins: one request, one answer,
// over the connection to the device; every request leaves a trace line.
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;

namespace PosThirdParty
{
    internal static class ModbusTcp
    {
        private static int transaction;

        /// <summary>Sends function with its data to unit and returns the answer's data after the
        /// function code; a Modbus exception answer throws.</summary>
        public static byte[] Request(TcpClient client, byte unit, byte function, params ushort[] words)
        {
            Trace.WriteLine($"Modbus TCP {client.Client.RemoteEndPoint} unit {unit} function {function}: {string.Join(",", words)}");
            var pdu = new MemoryStream();
            pdu.WriteByte(function);
            foreach (ushort word in words)
                WriteWord(pdu, word);
            if (function == 0x10) // write multiple registers: address, count, byte count, values
                pdu = InsertByteCount(pdu.ToArray());
            byte[] body = pdu.ToArray();
            var frame = new MemoryStream();
            WriteWord(frame, (ushort)System.Threading.Interlocked.Increment(ref transaction));
            WriteWord(frame, 0);
            WriteWord(frame, (ushort)(body.Length + 1));
            frame.WriteByte(unit);
            frame.Write(body, 0, body.Length);
            NetworkStream stream = client.GetStream();
            stream.Write(frame.ToArray(), 0, (int)frame.Length);

            byte[] header = ReadExactly(stream, 7);
            byte[] answer = ReadExactly(stream, (header[4] << 8 | header[5]) - 1);
            if (answer[0] != function)
                throw new IOException($"Modbus exception {answer[1]} for function {function}");
            byte[] data = new byte[answer.Length - 1];
            Array.Copy(answer, 1, data, 0, data.Length);
            return data;
        }

        private static MemoryStream InsertByteCount(byte[] pdu)
        {
            var result = new MemoryStream();
            result.Write(pdu, 0, 5);
            result.WriteByte((byte)(pdu.Length - 5));
            result.Write(pdu, 5, pdu.Length - 5);
            return result;
        }

        private static void WriteWord(Stream stream, ushort word)
        {
            stream.WriteByte((byte)(word >> 8));
            stream.WriteByte((byte)word);
        }

        private static byte[] ReadExactly(Stream stream, int count)
        {
            byte[] buffer = new byte[count];
            for (int read = 0, n; read < count; read += n)
                if ((n = stream.Read(buffer, read, count - read)) == 0)
                    throw new IOException("Modbus device closed the connection");
            return buffer;
        }
    }
}
