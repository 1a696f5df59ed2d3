// Stand-in for HslCommunication (industrial device communication library, not served): the Modbus
// TCP client the plug-in reads the seasoning dispenser's coils and registers with.
using System;
using System.Net.Sockets;
using PosThirdParty;

namespace HslCommunication
{
    public class OperateResult
    {
        public bool IsSuccess { get; set; }
        public string Message { get; set; }
    }

    public class OperateResult<T> : OperateResult
    {
        public T Content { get; set; }
    }
}

namespace HslCommunication.ModBus
{
    public class ModbusTcpNet
    {
        private readonly string ipAddress;
        private readonly int port;
        private readonly byte station;
        private TcpClient client;

        public ModbusTcpNet(string ipAddress, int port, byte station)
        {
            this.ipAddress = ipAddress;
            this.port = port;
            this.station = station;
        }

        public OperateResult ConnectServer()
        {
            return Run(() =>
            {
                client?.Close();
                client = new TcpClient(ipAddress, port);
                return true;
            });
        }

        public OperateResult ConnectClose()
        {
            return Run(() =>
            {
                client?.Close();
                return true;
            });
        }

        /// <summary>Reads one coil (function 1) at the address.</summary>
        public OperateResult<bool> ReadCoil(string address)
        {
            return Run(() => (ModbusTcp.Request(client, station, 0x01, ushort.Parse(address), 1)[1] & 1) == 1);
        }

        /// <summary>Reads one holding register (function 3) at the address.</summary>
        public OperateResult<ushort> ReadUInt16(string address)
        {
            return Run(() =>
            {
                byte[] data = ModbusTcp.Request(client, station, 0x03, ushort.Parse(address), 1);
                return (ushort)(data[1] << 8 | data[2]);
            });
        }

        // A failure gives IsSuccess false and the error's message, as the library reports it.
        private static OperateResult<T> Run<T>(Func<T> request)
        {
            try
            {
                return new OperateResult<T> { IsSuccess = true, Content = request() };
            }
            catch (Exception ex)
            {
                return new OperateResult<T> { Message = ex.Message };
            }
        }
    }
}

namespace HslCommunication.LogNet
{
    // The plug-in imports this namespace and uses none of it.
    internal static class NamespaceMarker { }
}
