using System;
using System.IO;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Header shared by every XDHSP message. Serialized, big-endian, a message is:
    /// code (2, the eLegacyMessageClass value), length of what follows (2), GatewayID (2),
    /// GatewayUniqueID (6), MessageTime (4, seconds since 2000-01-01), MessageTTL (1),
    /// Priority (1), DeviceType (1), DeviceID (4), TransactionID (4), then the message's own
    /// fields.
    /// </summary>
    [Serializable]
    public abstract class XDHSP
    {
        /// <summary>
        /// Zero of every time field in a message.
        /// </summary>
        internal static readonly DateTime TimeBase = new DateTime(2000, 1, 1);

        public ushort GatewayID { get; set; }
        public DateTime MessageTime { get; set; } = TimeBase;
        public byte MessageTTL { get; set; }
        public byte Priority { get; set; }
        public eDeviceTypes DeviceType { get; set; } = eDeviceTypes.Unknown;
        public uint DeviceID { get; set; }
        /// <summary>
        /// Six bytes; a shorter array is sent zero-padded.
        /// </summary>
        public byte[] GatewayUniqueID { get; set; } = new byte[6];
        public uint TransactionID { get; set; }

        internal abstract eLegacyMessageClass MessageClass { get; }

        /// <summary>
        /// Writes the fields that follow the header.
        /// </summary>
        internal abstract void WriteBody(XDHSPWriter writer);

        internal byte[] ToBytes()
        {
            XDHSPWriter body = new XDHSPWriter();
            body.Write(GatewayID);
            body.Write(GatewayUniqueID, 6);
            body.Write(MessageTime);
            body.Write(MessageTTL);
            body.Write(Priority);
            body.Write((byte)DeviceType);
            body.Write(DeviceID);
            body.Write(TransactionID);
            WriteBody(body);
            byte[] rest = body.ToArray();

            XDHSPWriter message = new XDHSPWriter();
            message.Write((ushort)MessageClass);
            message.Write(checked((ushort)rest.Length));
            message.Write(rest, rest.Length);
            return message.ToArray();
        }
    }

    /// <summary>
    /// Big-endian writer of message fields.
    /// </summary>
    internal sealed class XDHSPWriter
    {
        private readonly MemoryStream m_Stream = new MemoryStream();

        public void Write(byte value)
        {
            m_Stream.WriteByte(value);
        }

        public void Write(bool value)
        {
            m_Stream.WriteByte(value ? (byte)1 : (byte)0);
        }

        public void Write(ushort value)
        {
            m_Stream.WriteByte((byte)(value >> 8));
            m_Stream.WriteByte((byte)value);
        }

        public void Write(uint value)
        {
            Write((ushort)(value >> 16));
            Write((ushort)value);
        }

        /// <summary>
        /// Seconds since 2000-01-01; a time before that, or past 2136, throws OverflowException.
        /// </summary>
        public void Write(DateTime value)
        {
            Write(checked((uint)(value - XDHSP.TimeBase).TotalSeconds));
        }

        /// <summary>
        /// Exactly length bytes: a null or shorter array is zero-padded, a longer one throws
        /// ArgumentException.
        /// </summary>
        public void Write(byte[] value, int length)
        {
            byte[] field = new byte[length];
            if (value != null)
                Array.Copy(value, field, value.Length);
            m_Stream.Write(field, 0, length);
        }

        /// <summary>
        /// A count byte, then the bytes; more than 255 throws OverflowException.
        /// </summary>
        public void WriteCounted(byte[] value)
        {
            Write(checked((byte)value.Length));
            Write(value, value.Length);
        }

        /// <summary>
        /// One byte a character, as the form reads its Latin-1 text boxes.
        /// </summary>
        public static byte[] Latin1(string text)
        {
            byte[] bytes = new byte[text.Length];
            for (int i = 0; i < text.Length; i++)
                bytes[i] = Convert.ToByte(text[i]);
            return bytes;
        }

        public byte[] ToArray()
        {
            return m_Stream.ToArray();
        }
    }
}
