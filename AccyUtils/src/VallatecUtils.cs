// vallatecUtils: the text helpers 006 (zaltaVex) calls, under the name it uses; the code stands in AccyUtils.
namespace vallatecUtils
{
    public static class VallatecUtils
    {
        public static string ByteArrayToHexString(byte[] bytes) { return accyUtils.AccyUtils.ByteArrayToHexString(bytes); }

        public static string MacWithColons(string mac) { return accyUtils.AccyUtils.MacWithColons(mac); }
    }
}
