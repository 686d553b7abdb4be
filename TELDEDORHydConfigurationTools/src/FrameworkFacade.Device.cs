namespace TELDEDOR.Hyd.ConfigurationTools
{
    /// <summary>
    /// The workspace's device side: reading the keys from a chip's stores, writing them back and
    /// creating a store. Until this project references the device stand-in (stubs/VirtualChip),
    /// every call fails with that reason.
    /// </summary>
    public partial class FrameworkFacade
    {
        private const string NoDevice = "No device library: the configuration engine doesn't reference stubs/VirtualChip yet";

        public bool LoadFromDeviceUenergy(string connection, bool merge) { return Fail(NoDevice); }

        public bool LoadFromDeviceHydEeprom(string connection, bool merge) { return Fail(NoDevice); }

        public bool LoadFromDeviceHydCrs(string connection, DeviceNvsTypes location) { return Fail(NoDevice); }

        public bool SaveToDeviceUenergy(string connection, bool merge) { return Fail(NoDevice); }

        public bool SaveToDeviceHydEeprom(string connection, int sizeExp, int i2cMask) { return Fail(NoDevice); }

        public bool SaveToDeviceHydCrs(string connection, bool resetAfter) { return Fail(NoDevice); }

        public bool CreateKeyStore(string connection, DeviceNvsTypes location, int storeId, int sizeBytes, int appId, bool paired) { return Fail(NoDevice); }
    }
}
