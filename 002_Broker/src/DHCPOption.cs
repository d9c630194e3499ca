/*
 * Represents one DHCP option as a code, a length byte and a value, and converts between a list of
 * options and the raw bytes that follow the magic cookie in a packet. DHCPPacket.GetBytes calls
 * GetBytes on each option in list order, and DHCPPacket.Parse hands the bytes after the cookie to
 * Parse.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;

namespace Broker
{
    public class DHCPOption
    {
        // 1 byte per code
        // 4 bytes per ip
        public byte code;
        public byte length;
        public byte[] value;

        public DHCPOption() { }

        /// <summary>
        /// Convert the individual option back to bytes
        /// </summary>
        /// <returns></returns>
        public byte[] GetBytes()
        {
            // The length byte is written as stored, not taken from value.Length, so callers must
            // keep the two in step; code 53, length 1 and value {8} give {53, 1, 8}.
            byte[] optionBytes = new byte[] { code, length }; // small dhcp option data size - it should never be more than 255
            return optionBytes.Concat(value).ToArray();
        }

        /// <summary>
        /// Create a list of options from bytes
        /// </summary>
        /// <param name="bytes"></param>
        /// <returns></returns>
        public static List<DHCPOption> Parse(byte[] bytes)
        {
            var options = new List<DHCPOption>();
            if (bytes == null || bytes.Length == 0)
            {
                return options;
            }
            try
            {
                using (MemoryStream ms = new MemoryStream(bytes))
                {
                    using (BinaryReader reader = new BinaryReader(ms))
                    {
                        // Each pass reads one code byte; a PAD byte is skipped on its own, and END
                        // stops the loop, so anything after END is ignored.
                        while (DHCPConstants.BytesRemaining(reader) > 0)
                        {
                            var code = reader.ReadByte();
                            if (code == DHCPConstants.PAD)
                            {
                                continue;
                            }
                            if (code == DHCPConstants.END)
                            {
                                break;
                            }
                            var length = (int)reader.ReadByte();
                            // A declared length longer than what is left is cut to the remaining
                            // bytes: for {72, 8, 1, 2, 3, 4} the length 8 becomes 4, and the
                            // option holds {1, 2, 3, 4} with length 4.
                            length = Math.Min(length, DHCPConstants.BytesRemaining(reader));
                            var value = new byte[length];
                            reader.Read(value);
                            options.Add(new DHCPOption()
                            {
                                code = code,
                                length = (byte)length,
                                value = value
                            });
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // A read that fails part way keeps the options already added, so the caller gets a
                // partial list rather than an exception.
                Logger.Log.Warn("Unable to parse DHCP options", e);
            }
            return options;
        }
    }
}
