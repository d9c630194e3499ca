/*
 * Builds and reads the fixed-layout DHCP message used for the DHCP query: a 236-byte header (op,
 * htype, hlen, hops, xid, secs, flags, four addresses, chaddr, sname, file), then the four-byte
 * magic cookie, then the options. GetBytes writes the fields in that order and appends each option
 * and one END byte. Parse reads them back in the same order and decodes options only when the
 * cookie matches. Both catch and log their own exceptions, so a failure shows up as an empty array
 * or a partly filled packet.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Collections.Generic;

namespace Broker
{
    public class DHCPPacket
    {
        public byte hops;
        /// <summary>
        /// These defaults describe a request over Ethernet; hlen 6 is the hardware address length
        /// for that type.
        /// </summary>
        public byte op = DHCPConstants.BOOTREQUEST;
        public byte htype = DHCPConstants.ETHERNET;
        public byte hlen = 6;
        public byte[] xid = new byte[4];
        public byte[] secs = new byte[2];
        public byte[] flags = new byte[2];
        public byte[] ciaddr = new byte[4];
        public byte[] yiaddr = new byte[4];
        public byte[] siaddr = new byte[4];
        public byte[] giaddr = new byte[4];
        public byte[] chaddr = new byte[16];
        public byte[] sname = new byte[64];
        public byte[] file = new byte[128];
        /// <summary>
        /// MAGIC_COOKIE builds a new array on every read, so this field never shares its array with
        /// another packet.
        /// </summary>
        public byte[] magicCookie = DHCPConstants.MAGIC_COOKIE;
        /// <summary>
        /// Only Parse fills optionsBytes; GetBytes builds its option bytes from the options list
        /// instead.
        /// </summary>
        public byte[] optionsBytes = new byte[0];
        public List<DHCPOption> options = new List<DHCPOption>();

        /// <summary>
        /// Each packet gets a new transaction id from the four bytes of one shared Random.Next
        /// value, in the machine's byte order. A given client address becomes ciaddr; otherwise
        /// ciaddr keeps its four-byte default.
        /// </summary>
        public DHCPPacket(IPAddress clientAddress = null)
        {
            xid = BitConverter.GetBytes(DHCPConstants.Random.Next());
            if (clientAddress != null)
            {
                ciaddr = clientAddress.GetAddressBytes();
            }
        }

        /// <summary>
        /// Convert the DHCP packet to the byte array representation
        /// </summary>
        /// <returns></returns>
        public byte[] GetBytes()
        {
            // On any failure while writing, this empty array is what the caller gets.
            byte[] bytes = new byte[0];
            try
            {
                using (MemoryStream ms = new MemoryStream())
                {
                    using (BinaryWriter writer = new BinaryWriter(ms))
                    {
                        writer.Write(op);
                        writer.Write(htype);
                        writer.Write(hlen);
                        writer.Write(hops);
                        writer.Write(xid);
                        writer.Write(secs);
                        writer.Write(flags);
                        writer.Write(ciaddr);
                        writer.Write(yiaddr);
                        writer.Write(siaddr);
                        writer.Write(giaddr);
                        writer.Write(chaddr);
                        writer.Write(sname);
                        writer.Write(file);
                        writer.Write(magicCookie);
                        // The options are joined lazily and turned into one array by ToArray, so
                        // their order in the options list is their order in the packet.
                        IEnumerable<byte> optionsStream = new byte[0];
                        foreach (var option in options)
                        {
                            optionsStream = optionsStream.Concat(option.GetBytes());
                        }
                        writer.Write(optionsStream.ToArray());
                        writer.Write(DHCPConstants.END);
                        ms.Flush();
                        bytes = ms.GetBuffer();
                    }
                }
            }
            catch (Exception e)
            {
                Logger.Log.Warn("Unable to generate DHCP packet bytes", e);
            }
            return bytes;
        }

        /// <summary>
        /// Parse a dhcp packet from bytes (expected from response packets)
        /// </summary>
        /// <param name="bytes"></param>
        /// <returns></returns>
        public static DHCPPacket Parse(byte[] bytes)
        {
            // For null or empty input, this default packet is returned, with a fresh xid and no
            // options.
            var packet = new DHCPPacket(); // default
            if (bytes == null || bytes.Length == 0)
            {
                return packet;
            }
            try
            {
                using (MemoryStream ms = new MemoryStream(bytes))
                {
                    using (BinaryReader reader = new BinaryReader(ms))
                    {
                        // ReadByte throws at the end of the stream, so input shorter than four
                        // bytes ends in the catch. The later ReadBytes calls return shorter arrays
                        // instead of throwing when bytes run out.
                        packet.op = reader.ReadByte();
                        packet.htype = reader.ReadByte();
                        packet.hlen = reader.ReadByte();
                        packet.hops = reader.ReadByte();

                        packet.xid = reader.ReadBytes(4);
                        packet.secs = reader.ReadBytes(2);
                        packet.flags = reader.ReadBytes(2);

                        packet.ciaddr = reader.ReadBytes(4);
                        packet.yiaddr = reader.ReadBytes(4);
                        packet.siaddr = reader.ReadBytes(4);
                        packet.giaddr = reader.ReadBytes(4);

                        packet.chaddr = reader.ReadBytes(16);
                        packet.sname = reader.ReadBytes(64);
                        packet.file = reader.ReadBytes(128);

                        packet.magicCookie = reader.ReadBytes(4);
                        // Everything after the cookie is kept as raw option bytes, including any
                        // bytes after END.
                        packet.optionsBytes = reader.ReadBytes(DHCPConstants.BytesRemaining(reader));
                    }
                }
                // A short or mismatched cookie leaves options empty, so a lookup such as the
                // WWW_SERVER search in the DHCP query finds nothing.
                if (packet.magicCookie.SequenceEqual(DHCPConstants.MAGIC_COOKIE))
                {
                    packet.options = DHCPOption.Parse(packet.optionsBytes);
                }
                else
                {
                    Logger.Log.Warn("Not a DHCP packet; no options to parse");
                }
            }
            catch (Exception e)
            {
                Logger.Log.Warn("Unable to parse DHCP packet", e);
            }
            return packet;
        }
    }
}
