namespace TELDEDOR.Hyd.ConfigurationTools
{
    /// <summary>Kinds of subsystem a chip's configuration is divided into.</summary>
    public enum SubsystemTypes { RawMode, ADAP_DSP_IDS, AUDIO, PSAUDIO, Uenergy, HydEeprom }

    /// <summary>How a key's value is shaped.</summary>
    public enum MetadataTypes { Simple, Enum, Structure, RawData, Internal }

    /// <summary>Element type of a simple key, a structure field or an array item.</summary>
    public enum SimpleElementTypes { unknown, String, uint8, uint16, uint32, uint64, int8, int16, int32, int64 }

    /// <summary>Who may read and write a key.</summary>
    public enum AccessRights { NONE, READ_ONLY, WRITE_ONLY, READ_WRITE, INIT_ONLY }

    /// <summary>Where a key store lives on the device.</summary>
    public enum DeviceNvsTypes { DeviceNvsRam, DeviceNvsFs, DeviceNvsSqifi, DeviceNvsMm }

    /// <summary>
    /// Workspace layers. 0 holds the defaults (ROM or device defaults); 1..15 are the device stores,
    /// store list position p being layer p + 1; ALL is the combined view of every layer.
    /// </summary>
    public enum LayerIndex
    {
        Invalid = -1,
        Default = 0,
        BASE_ROM = 0,
        Base = 1,
        LAYER_1 = 1,
        Application = 15,
        Highest = 15,
        ALL = 16,
    }
}
