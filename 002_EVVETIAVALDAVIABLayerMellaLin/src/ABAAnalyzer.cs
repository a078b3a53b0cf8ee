using System;

namespace EVVETIA.VALDAVIA.BLayer.MellaLin
{
    /// <summary>
    /// Checks a magnetic-stripe character buffer of 5-bit characters that ends with the 0x1F stop
    /// character and is followed by an LRC byte. Both checks read the shared static buffer.
    /// </summary>
    public static class ABAAnalyzer
    {
        private static byte[] buf;

        /// <summary>
        /// Returns true only if every character before the first 0x1F has odd parity and a 0x1F is
        /// found. LRCIndex is then the index of that stop character, and -1 otherwise.
        /// </summary>
        private static bool validateParityBits(out int LRCIndex)
        {
            int LRCOffset = 0;

            LRCIndex = -1;

            while (LRCOffset < buf.Length && buf[LRCOffset] != 31)
            {

                // Characters use only bits 0-4, so any of the top three bits being set rejects the
                // buffer.
                if ((buf[LRCOffset] & 0xE0) != 0)
                {
                    return false;
                }

                // This counts the ones among the four data bits (0-3). Bit 4 is the parity bit and
                // must make the total count of ones odd.
                int changedCount = 0;

				if ((buf[LRCOffset] & 0x01) != 0)
				{
					changedCount++;
				}

				if ((buf[LRCOffset] & 0x02) != 0)
				{
					changedCount++;
				}

				if ((buf[LRCOffset] & 0x04) != 0)
				{
					changedCount++;
				}

				if ((buf[LRCOffset] & 0x08) != 0)
				{
					changedCount++;
				}
                
                // Odd parity
				if (changedCount % 2 == 0)
				{
					if ((buf[LRCOffset] & 0x10) == 0)   // if each of the 4-bit group have even-number of 1-bits, and the parity-bit is 0, it is invalid as according to the spec, the parity-bit has to change
					{
						return false;
					}
				}
				else
				{
					if ((buf[LRCOffset] & 0x10) != 0)  // if each of the 4-bit group have odd-number of 1-bits, and the parity-bit is 1, it is invalid as according to the spec, the parity-bit has to change
					{
						return false;
					}
				}

                LRCOffset++;
            }

            // The loop also ends when it runs off the buffer, so this rejects input that has no
            // stop character.
            if (LRCOffset >= buf.Length || buf[LRCOffset] != 31)
            {
                return false;
            }

            LRCIndex = LRCOffset;
            return true;
        }

        /// <summary>
        /// XORs every byte up to and including the first 0x1F and compares the result with the byte
        /// right after it. Example: 0x0B, 0x01, 0x1F gives 0x15, so the next byte must be 0x15.
        /// </summary>
        private static bool CheckLRC()
		{
			int LRCOffset = 0;
			int LRCAccumulator = 0;
			bool StopPatternFound = false;

			while ((LRCOffset < buf.Length) && (StopPatternFound == false))
			{
				LRCAccumulator ^= (int)buf[LRCOffset];  

				if (buf[LRCOffset] == 0x1F)
				{
					StopPatternFound = true;
				}

				LRCOffset++;
			}

			// Returns false when the stop character is the last byte or is missing, because then
			// no LRC byte follows.
			return LRCOffset < buf.Length && Convert.ToByte(LRCAccumulator) == buf[LRCOffset];
		}
    }
}
