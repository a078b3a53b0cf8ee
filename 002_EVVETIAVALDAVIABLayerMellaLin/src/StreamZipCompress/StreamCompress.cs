using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;

namespace StreamZipCompress
{
    /// <summary>
    /// Deflate compression of remoting payloads, done by System.IO.Compression.DeflateStream.
    /// </summary>
    public class StreamCompress
    {
        /// <summary>
        /// Returns a stream over exactly the compressed bytes; GetBuffer() is allowed and holds no
        /// spare capacity.
        /// </summary>
        public MemoryStream Deflate(byte[] data)
        {
            MemoryStream packed = new MemoryStream();
            using (DeflateStream zip = new DeflateStream(packed, CompressionMode.Compress, true))
            {
                zip.Write(data, 0, data.Length);
            }
            byte[] compressed = packed.ToArray();
            return new MemoryStream(compressed, 0, compressed.Length, false, true);
        }

        /// <summary>
        /// Inflates the input from its current position into a new array in output and returns its
        /// length. Throws TimeoutException once inflating has taken longer than timeout
        /// (TimeSpan.MaxValue: no limit), and InvalidDataException for data that is not deflated.
        /// </summary>
        public int Inflate(MemoryStream input, ref byte[] output, TimeSpan timeout)
        {
            Stopwatch watch = Stopwatch.StartNew();
            MemoryStream unpacked = new MemoryStream();
            byte[] chunk = new byte[4096];
            using (DeflateStream unzip = new DeflateStream(input, CompressionMode.Decompress, true))
            {
                int read;
                while ((read = unzip.Read(chunk, 0, chunk.Length)) > 0)
                {
                    unpacked.Write(chunk, 0, read);
                    if (watch.Elapsed > timeout)
                        throw new TimeoutException("StreamCompress.Inflate: no result within " + timeout + ".");
                }
            }
            output = unpacked.ToArray();
            return output.Length;
        }
    }
}
