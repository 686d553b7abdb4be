/*
 * Enumerates four values, Name, Version, DateReleased and Description, numbered 0 to 3 by
 * declaration order.
 */
namespace TELDEDOR.HostTools.ConfigApp
{
    public enum ChipColumn { Name, Version, DateReleased, Description}
}
