// vallatecUtils: the text helpers 006 (zaltaVex) calls; the same helpers 005 calls on AccyUtils.
using System;
using System.Text;

namespace vallatecUtils
{
    public static class VallatecUtils
    {
        /// <summary>Uppercase hex, no separators: { 0x80, 0x0F } gives "800F"; null gives "".</summary>
        public static string ByteArrayToHexString(byte[] bytes)
        {
            return bytes == null ? string.Empty : BitConverter.ToString(bytes).Replace("-", "");
        }

        /// <summary>"001122334455" gives "00:11:22:33:44:55".</summary>
        public static string MacWithColons(string mac)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < mac.Length; i += 2)
                sb.Append(i == 0 ? "" : ":").Append(mac, i, Math.Min(2, mac.Length - i));
            return sb.ToString();
        }
    }
}
