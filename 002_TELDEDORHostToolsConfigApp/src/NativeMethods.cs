using System;

namespace TELDEDOR.HostTools.ConfigApp
{
    /// <summary>
    /// The transport library's stream calls that ConfigApp uses to ask a connected chip for its
    /// type. The native library can't be had here: these calls are managed and reach the
    /// VirtualChip stand-in (stubs/VirtualChip). A stream is known only between open and close.
    /// </summary>
    internal static class NativeMethods
    {
        /// <summary>Opens a stream on the connection; 0 means success and sets aStream.</summary>
        internal static int pttrans_stream_open(ref uint aStream, string aConnection)
        {
            return VirtualChip.Transport.StreamOpen(ref aStream, aConnection);
        }

        /// <summary>The chip helper of an open stream: its value is the chip's id, which XapHelper turns into a chip type.</summary>
        internal static IntPtr GetCXapHelperFromStream(uint aStream)
        {
            return new IntPtr(VirtualChip.Transport.ChipId(aStream));
        }

        internal static void pttrans_stream_close(uint aStream)
        {
            VirtualChip.Transport.StreamClose(aStream);
        }
    }
}
