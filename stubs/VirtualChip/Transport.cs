// Stand-in for the transport library's stream calls (pttrans_stream_open/close and the chip
// helper on a stream): a stream is a number handed out for a chip that answered on the connection.
using System.Collections.Generic;

namespace VirtualChip
{
    public static class Transport
    {
        static readonly Dictionary<uint, Chip> sStreams = new Dictionary<uint, Chip>();
        static uint sNext = 1;

        /// <summary>0 and a new stream when a chip answers on the connection, else -1.</summary>
        public static int StreamOpen(ref uint aStream, string aConnection)
        {
            string error;
            Chip chip = Chip.Open(aConnection, out error);
            if (chip == null)
            {
                return -1;
            }
            lock (sStreams)
            {
                aStream = sNext++;
                sStreams[aStream] = chip;
            }
            return 0;
        }

        /// <summary>The id of the chip on an open stream (0 if the stream is unknown).</summary>
        public static ushort ChipId(uint aStream)
        {
            Chip chip;
            lock (sStreams)
            {
                return sStreams.TryGetValue(aStream, out chip) ? chip.Id : (ushort)0;
            }
        }

        public static void StreamClose(uint aStream)
        {
            lock (sStreams)
            {
                sStreams.Remove(aStream);
            }
        }
    }
}
