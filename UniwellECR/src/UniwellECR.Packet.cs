/*
 * Frames a payload for the serial link in two forms. packetString is STX, the payload, a
 * terminator and an XOR checksum over payload and terminator only. packetStringDX is a lead byte
 * (STX unless one is given), the payload, the terminator and an XOR checksum over every byte
 * before it. packetBytes holds packetString with one byte per character.
 */
namespace UniwellECR
{
    using System;

    public partial class UniwellECR
    {
        public class Packet
        {
            public string packetString;
            public string packetStringDX;
            public byte[] packetBytes;

            public Packet(string data)
            {
                // E.g. payload "AB": the DX form is STX A B ETX followed by 0x02
                // (0x02^0x41^0x42^0x03). The legacy form is STX A B 0x17 followed by 0x14, because
                // STX is added only after its checksum is computed.
                packetStringDX = String.Format("{0}{1}{2}", '\x2', data, '\x3');
                packetStringDX += (char)CRC(packetStringDX);
                data = String.Format("{0}{1}", data, '\x17');
                data = String.Format("{0}{1}{2}", '\x2', data, (char)CRC(data));
                packetString = data;
                packetBytes = new byte[data.Length];
                // The cast keeps the low eight bits of each character.
                for (int i = 0; i < data.Length; i++)
                    packetBytes[i] = (byte)data[i];
            }

            public Packet(string data, byte terminator)
            {
                packetStringDX = String.Format("{0}{1}{2}", '\x2', data, (char)terminator);
                packetStringDX += (char)CRC(packetStringDX);
                data = String.Format("{0}{1}", data, (char)terminator);
                data = String.Format("{0}{1}{2}", '\x2', data, (char)CRC(data));
                packetString = data;
                packetBytes = new byte[data.Length];
                for (int i = 0; i < data.Length; i++)
                    packetBytes[i] = (byte)data[i];
            }

            public Packet(string data, byte terminator, byte predictor)
            {
                // The lead byte changes only the DX form; the legacy form still starts with STX.
                packetStringDX = String.Format("{0}{1}{2}", (char)predictor, data, (char)terminator);
                packetStringDX += (char)CRC(packetStringDX);
                data = String.Format("{0}{1}", data, (char)terminator);
                data = String.Format("{0}{1}{2}", '\x2', data, (char)CRC(data));
                packetString = data;
                packetBytes = new byte[data.Length];
                for (int i = 0; i < data.Length; i++)
                    packetBytes[i] = (byte)data[i];
            }

            /// <summary>
            /// XOR of the low byte of each character: empty input gives 0, and "AB" gives 0x03.
            /// </summary>
            public static byte CRC(string data)
            {
                byte crc = 0;
                for (int i = 0; i < data.Length; i++)
                {
                    crc = (byte)(crc ^ (byte)data[i]);
                }
                return crc;
            }
        }
    }
}
