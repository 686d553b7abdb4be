/*
 * Enumerates three values, ProgId, Label and PSID, numbered 0 to 2 by declaration order.
 */
namespace TELDEDOR.HostTools.ConfigApp
{
    public enum KeyColumn { ProgId, Label, PSID }
}
