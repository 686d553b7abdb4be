/*
 * Defines numeric error codes, each set explicitly and running without gaps from 1000 to 1028.
 * They name failures for the Atmel, CSR, DSP, NXP_KU84 and QCC3095 upgrades, along with log,
 * checksum, Bluetooth address and general exception failures.
 */
namespace Accessory.Programming.Software
{
    public enum Errors : int
    {
        /// <summary>
        /// Codes start at 1000, so 0, the enum's default value, is not a named error.
        /// </summary>
        FLIP_NOT_INSTALLED = 1000,

        SELECTED_DEVICE_NOT_EXIST = 1001,

        UPGRADE_PACKAGE_NOT_VALID = 1002,

        UPGRADE_PACKAGE_NOT_FOUND = 1003,

        ATMEL_FIRMWARE_INVALID = 1004,

        UNABLE_TO_CONNECT_FOR_CSR_UPGRADE = 1005,

        UNABLE_TO_CONNECT_FOR_ATMEL_UPGRADE = 1006,

        NOT_IN_CSR_MODE = 1007,

        NOT_IN_CDC_MODE_INITIALLY = 1008,

        NOT_IN_CDC_MODE_AFTER_CSR_UPGRADE = 1009,

        NOT_IN_CDC_MODE_AFTER_ATMEL_UPGRADE = 1010,

        NOT_IN_ATMEL_DFU_MODE = 1011,

        CSR_NOT_SUCCESSFULLY_UPGRADED = 1012,

        ATMEL_NOT_SUCCESSFULLY_UPGRADED = 1013,

        UNABLE_TO_RETRIEVE_LOG = 1014,

        EXCEPTION = 1015,

        UNABLE_TO_DETERMINE_CHECKSUM = 1016,

        UNABLE_TO_RETRIEVE_BT_ADDRESS = 1017,

        NOT_IN_DSP_DFU_MODE = 1018,

        DSP_NOT_SUCCESSFULLY_UPGRADED = 1019,

        UNABLE_TO_CONNECT_FOR_DSP_UPGRADE = 1020,

        NXP_KU84_NOT_SUCCESSFULLY_UPGRADED = 1021,

        UNABLE_TO_CONNECT_FOR_NXP_KU84_UPGRADE = 1022,

        NOT_IN_NXP_KU84_DFU_MODE = 1023,

        QCC3095_NOT_SUCCESSFULLY_UPGRADED = 1024,
       
        UNABLE_TO_CONNECT_FOR_QCC3095_UPGRADE = 1025,

        NOT_IN_QCC3095_DFU_MODE = 1026,

        QCC3095_HID_CONNECT_FAILED = 1027,

        /// <summary>
        /// Because every value is explicit, inserting a member anywhere changes no existing code.
        /// </summary>
        QCC3095_UPGRADE_TIMED_OUT = 1028,
    }
}
