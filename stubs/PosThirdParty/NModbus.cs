// Stand-in for NModbus (Modbus.Device, not served): the Modbus TCP master the plug-in writes the
// seasoning dispenser's coils and registers with, over a connection the caller opened.
using System.Net.Sockets;
using PosThirdParty;

namespace Modbus.Device
{
    public class ModbusIpMaster
    {
        private readonly TcpClient client;

        private ModbusIpMaster(TcpClient client)
        {
            this.client = client;
        }

        public static ModbusIpMaster CreateIp(TcpClient client)
        {
            return new ModbusIpMaster(client);
        }

        public void WriteSingleCoil(byte slaveAddress, ushort coilAddress, bool value)
        {
            ModbusTcp.Request(client, slaveAddress, 0x05, coilAddress, (ushort)(value ? 0xFF00 : 0));
        }

        public void WriteSingleRegister(byte slaveAddress, ushort registerAddress, ushort value)
        {
            ModbusTcp.Request(client, slaveAddress, 0x06, registerAddress, value);
        }

        public void WriteMultipleRegisters(byte slaveAddress, ushort startAddress, ushort[] data)
        {
            var words = new ushort[data.Length + 2];
            words[0] = startAddress;
            words[1] = (ushort)data.Length;
            data.CopyTo(words, 2);
            ModbusTcp.Request(client, slaveAddress, 0x10, words);
        }
    }
}
