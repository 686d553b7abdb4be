namespace accyBT
{
    /// <summary>Product IDs of the config file (column 2) that the tool handles specially.</summary>
    public enum ProductType : byte
    {
        APS_MTP_850 = 1,
        APS_MTP_3000 = 2,
        APS_XPR5380 = 3,
        APS_XPR6550 = 4,
        APS_XPR7550 = 5,
        XTL_PLUS_XPR8300 = 6,
        SEP_XPR7350E = 7,
    }

    /// <summary>Value of the "Custom Speaker Profile" codeplug item: 3 = custom speaker profile.</summary>
    public enum CustomerConfigProfileType
    {
        CUSTOM_SPK = 3,
    }

    /// <summary>Codeplug value marking an item the device did not return.</summary>
    public enum APSCodePlug : uint
    {
        reserved = 0xDEADDEAD,
    }

    /// <summary>Remote control model the accessory reports (reply 0x0F); UNKNOWN until it answers.</summary>
    public enum RemoteControlMode : byte
    {
        XTL_2_1ghz = 0x01,
        XTL_1_9ghz = 0x02,
        APX_7000_ND = 0x03,
        APX_7000_LITE = 0x04,
        RLN6008 = 0x05,
        UNKNOWN = 0xFF,
    }

    /// <summary>Remote-control requests; the reply carries the same code as its first byte.</summary>
    public enum RemoteControlModelFeature : byte
    {
        GET_REMOTE_CTRL_RT_MODEL = 0x0F,
    }

    /// <summary>Channel knob support byte of the RT model reply.</summary>
    public enum OptionalFeatureVersion : byte
    {
        UNSUPPORTED = 0x00,
    }

    /// <summary>Lengths of the accessory frame: the request header and CRC, and the RT model payload.</summary>
    public static class PayloadLength
    {
        public const int ACC_FRAME_HEADER_LEN = 9;
        public const int ACC_RT_MODEL_LEN = 1;
    }

    /// <summary>Offsets in an accessory payload.</summary>
    public enum PayloadIndex : byte
    {
        FIELD_RT_MODEL = 0,
        OPCODE_LSB = 1,
        OPCODE_MSB = 2,
    }

    /// <summary>Remote programming functions (the request's version byte).</summary>
    public enum AccyRPF : byte
    {
        RPF_CODEPLUG = 0,
    }

    /// <summary>
    /// XNL data message types the accessory sends: both take a new transaction ID and flag
    /// (xnl_tx_data_msg treats 0 and 1 so).
    /// </summary>
    public enum MessageTypeXNL : byte
    {
        CMD_INFO = 0,
        CMD_DATA = 1,
    }

    /// <summary>
    /// Device types in the high byte of a sysmap logical identifier. An accessory is 0x09, the type
    /// the XNL device itself announces (xnl_config.XNL_DEVICE_CONN_REQUEST_DEVICE_TYPE_ACCY).
    /// </summary>
    public enum SysMapDeviceTypes : byte
    {
        DEVICE_TYPE_ACCESSORY = 0x09,
        DEVICE_TYPE_BATTERY = 0x0C,
    }
}
