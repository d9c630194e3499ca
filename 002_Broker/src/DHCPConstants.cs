using System.IO;

namespace Broker
{
    public static class DHCPConstants
    {
        // actual constants
        public static byte[] MAGIC_COOKIE { get { return new byte[] { 99, 130, 83, 99 }; } } // set for all dhcp packets
        /// <summary>
        /// One shared instance, so transaction ids made in quick succession do not repeat from the
        /// same seed.
        /// </summary>
        public readonly static System.Random Random = new System.Random();
        public readonly static byte PAD = 0x00;
        public readonly static byte END = 0xff;
        public readonly static byte BOOTREQUEST = 0x01; // also known as "OP"
        public readonly static byte ETHERNET = 0x01; // also known as "HTYPE"

        //options available from a DHCP packet or a DHCP offer
        public readonly static byte MESSAGE_TYPE = 53;
        public readonly static byte PARAMETER_REQUEST_LIST = 55;
        public readonly static byte INFORM = 8;
        public readonly static byte WWW_SERVER = 72; // "WWW Server Option"

        //other helpers
        public static int BytesRemaining(BinaryReader reader)
        {
            return (int)(reader.BaseStream.Length - reader.BaseStream.Position);
        }
    }
}
