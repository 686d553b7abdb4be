using System;
using System.Collections.Generic;
using System.Globalization;

namespace TELDEDOR.Hyd.ConfigurationTools
{
    /// <summary>
    /// Gives the chips, subsystems and key metadata of a configuration database (see <see cref="SdbReader"/>).
    /// A method that fails returns null and leaves its reason in <see cref="MetadataHelpers.LastFrameworkError"/>.
    /// </summary>
    public class NetMetadataProvider : IDisposable
    {
        private List<Chip> mChips;

        public NetMetadataProvider(string sdbPath)
        {
            try
            {
                mChips = SdbReader.Read(sdbPath);
            }
            catch (Exception ex)
            {
                MetadataHelpers.LastFrameworkError = ex.Message;
            }
        }

        public List<Chip> GetChips()
        {
            return mChips == null ? null : new List<Chip>(mChips);
        }

        public List<Subsystem> GetSubsystems(string label)
        {
            Chip chip = FindChip(mChips, label);
            return chip == null ? null : new List<Subsystem>(chip.Subsystems);
        }

        /// <summary>The keys of the chip's subsystem of that type and version, by PSID.</summary>
        public Dictionary<int, Metadata> GetMetadatas(string label, int version, SubsystemTypes type)
        {
            Chip chip = FindChip(mChips, label);
            if (chip == null)
            {
                return null;
            }
            foreach (Subsystem subsystem in chip.Subsystems)
            {
                if (subsystem.Type == type && subsystem.Version == version)
                {
                    return new Dictionary<int, Metadata>(subsystem.Keys);
                }
            }
            MetadataHelpers.LastFrameworkError = string.Format(CultureInfo.InvariantCulture,
                "System {0} has no {1} subsystem version {2}", label, type, version);
            return null;
        }

        /// <summary>Fills the key's Details (and those of its structure fields) from the database.</summary>
        public void GetMetadataDetails(Subsystem subsystem, Metadata metadata)
        {
            metadata.SetDetails(metadata.KnownDetails ?? new MetadataDetails(metadata.MetadataType.ToString().ToUpperInvariant()));
            foreach (StructField field in metadata.Details.StructFields)
            {
                GetMetadataDetails(subsystem, field.MetaData);
            }
        }

        /// <summary>
        /// The metadata of a key given by PSID in the chip's subsystem of that type: the database's
        /// key if it has one, else a raw key named by its decimal PSID.
        /// </summary>
        public Metadata GetMetadataByPsid(string label, SubsystemTypes type, int psid)
        {
            Chip chip = FindChip(mChips, label);
            Subsystem subsystem = chip == null ? null : chip.Subsystems.Find(s => s.Type == type);
            if (chip != null && subsystem == null)
            {
                MetadataHelpers.LastFrameworkError = string.Format(CultureInfo.InvariantCulture, "System {0} has no {1} subsystem", label, type);
            }
            return subsystem == null ? null : KeyOrRaw(subsystem, psid, false);
        }

        public void Dispose()
        {
            mChips = null;
        }

        internal static Chip FindChip(List<Chip> chips, string label)
        {
            Chip chip = chips == null ? null : chips.Find(c => string.Equals(c.SystemVersionLabel, label, StringComparison.OrdinalIgnoreCase));
            if (chip == null)
            {
                MetadataHelpers.LastFrameworkError = chips == null ? "No configuration database is open"
                    : string.Format(CultureInfo.InvariantCulture, "Unknown system '{0}'", label);
            }
            return chip;
        }

        /// <summary>
        /// The subsystem's key with that PSID, or (always when asRaw) raw metadata for it, named as
        /// the key or by its decimal PSID (PSIDs 1..0xFFFF, 1..0xFFFFFF for PSAUDIO).
        /// </summary>
        internal static Metadata KeyOrRaw(Subsystem subsystem, int psid, bool asRaw)
        {
            Metadata key;
            if (subsystem.Keys.TryGetValue(psid, out key) && !asRaw)
            {
                return key;
            }
            int highest = subsystem.Type == SubsystemTypes.PSAUDIO ? 0xFFFFFF : 0xFFFF;
            if (psid < 1 || psid > highest)
            {
                MetadataHelpers.LastFrameworkError = string.Format(CultureInfo.InvariantCulture,
                    "PSID {0} is outside 1..{1} in {2}", psid, highest, subsystem.Name);
                return null;
            }
            Metadata known = key;
            key = new Metadata
            {
                Name = known != null ? known.Name : psid.ToString(CultureInfo.InvariantCulture),
                Psid = psid,
                Label = known != null ? known.Label : string.Format(CultureInfo.InvariantCulture, "Raw key 0x{0:X4}", psid),
                MetadataType = MetadataTypes.RawData,
                SimpleType = SimpleElementTypes.uint16,
                Min = 0,
                Max = 0xFFFF,
                AccessRight = AccessRights.READ_WRITE,
            };
            key.KnownDetails = new MetadataDetails("RAW");
            key.SetDetails(key.KnownDetails);
            return key;
        }
    }

    /// <summary>Helpers over metadata, and the last error the engine reported.</summary>
    public static class MetadataHelpers
    {
        /// <summary>The text of the last error reported by the provider or the workspace.</summary>
        public static string LastFrameworkError { get; internal set; } = string.Empty;

        /// <summary>The description shown for a key: its label, else its name.</summary>
        public static string DisplayName(Metadata metadata)
        {
            return string.IsNullOrEmpty(metadata.Label) ? metadata.Name : metadata.Label;
        }
    }

    /// <summary>Start and end of the engine's use by a program.</summary>
    public static class Framework
    {
        /// <summary>The engine needs no start-up: the database and files are read when opened.</summary>
        public static void Init(string programFolder)
        {
            MetadataHelpers.LastFrameworkError = string.Empty;
        }

        public static void Deinit()
        {
        }
    }
}
