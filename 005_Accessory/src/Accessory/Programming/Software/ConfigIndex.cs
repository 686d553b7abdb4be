/*
 * Assigns each configuration entry an explicit int from 1 to 22, so default(ConfigIndex), which is
 * 0, names no member.
 */
namespace Accessory.Programming.Software
{
    public enum ConfigIndex : int
    {
        ProductName = 1,
        ProductID = 2,
        MemorySize = 3,
        USBID = 4,
        Atmel = 5,
        CSR = 6,   
        DSP = 7,
        NXP_KU84 = 8,
        QCC3095 = 9,
        SendFactoryTest = 10,
        LEDs = 11,
        LogSize = 12,
        MultipleVersions = 13,
        VoicePrompts = 14,
        Upgrade = 15,
        RetrieveLog = 16,
        Configuration = 17,
        Audio = 18,
        CSCommand = 19,
        Components = 20,
        HwRev = 21,
        /// <summary>
        /// Every value is explicit, so reordering these members leaves their numbers unchanged.
        /// </summary>
        AcmpVer = 22,
    }
}
