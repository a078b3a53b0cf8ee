using System;
using System.Text;

namespace EVVETIA.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Converts between bytes and their hexadecimal text, two digits a byte.
    /// </summary>
    public static class HexEncoding
    {
        /// <summary>
        /// Reads the hex digits of the text, two a byte, first digit high. Characters that are not
        /// hex digits, such as spaces or dashes, are skipped, and so is a last odd digit;
        /// discarded counts the skipped characters.
        /// </summary>
        public static byte[] GetBytes(string hexString, out int discarded)
        {
            discarded = 0;
            StringBuilder digits = new StringBuilder(hexString.Length);
            foreach (char c in hexString)
            {
                if (Uri.IsHexDigit(c))
                    digits.Append(c);
                else
                    discarded++;
            }
            if (digits.Length % 2 != 0)
            {
                discarded++;
                digits.Length--;
            }
            byte[] bytes = new byte[digits.Length / 2];
            for (int i = 0; i < bytes.Length; i++)
            {
                bytes[i] = (byte)((Uri.FromHex(digits[2 * i]) << 4) | Uri.FromHex(digits[2 * i + 1]));
            }
            return bytes;
        }

        /// <summary>
        /// Upper-case hex text of the bytes with no separators, e.g. "0002001B".
        /// </summary>
        public static string ToString(byte[] bytes)
        {
            StringBuilder text = new StringBuilder(bytes.Length * 2);
            foreach (byte b in bytes)
            {
                text.Append(b.ToString("X2"));
            }
            return text.ToString();
        }
    }
}
