using System.Collections.Generic;

namespace TELDEDOR.Hyd.ConfigurationTools
{
    /// <summary>
    /// Describes one configuration key (or one structure field): its identity, its value shape and
    /// its range. Details are filled in on demand by <see cref="NetMetadataProvider.GetMetadataDetails"/>.
    /// </summary>
    public class Metadata
    {
        public string Name { get; set; }
        public int Psid { get; set; }
        public string Label { get; set; }
        public long Min { get; set; }
        public long Max { get; set; }
        public string Format { get; set; }
        public bool IsArray { get; set; }
        public int ArrayMinLength { get; set; }
        public MetadataTypes MetadataType { get; set; }
        public SimpleElementTypes SimpleType { get; set; }
        public AccessRights AccessRight { get; set; }

        public MetadataDetails Details { get; private set; }

        public void SetDetails(MetadataDetails details)
        {
            Details = details;
        }

        /// <summary>The details as read from the database, handed out by GetMetadataDetails.</summary>
        internal MetadataDetails KnownDetails;

        /// <summary>Default value text per index text ("" for a key without indexes).</summary>
        internal readonly Dictionary<string, string> Defaults = new Dictionary<string, string>();

        public override string ToString()
        {
            return Name;
        }
    }

    /// <summary>
    /// The parts of a key's metadata that are only needed to edit it: enum names (in database order,
    /// the first being the empty value), structure fields and table indexes.
    /// </summary>
    public class MetadataDetails
    {
        public MetadataDetails(string kind)
        {
            Kind = kind;
        }

        public string Kind { get; private set; }
        public Dictionary<string, int> Enums { get; } = new Dictionary<string, int>();
        public List<StructField> StructFields { get; } = new List<StructField>();
        public List<TableIndex> TableIndexes { get; } = new List<TableIndex>();

        public override string ToString()
        {
            return Kind;
        }
    }

    /// <summary>One field of a structure key: its own metadata and its place in the packed value.</summary>
    public class StructField
    {
        public Metadata MetaData { get; set; }
        public int ElemBitWidth { get; set; }
        public int ElemLsbBitPos { get; set; }

        public override string ToString()
        {
            return MetaData == null ? string.Empty : MetaData.Name;
        }
    }

    /// <summary>One index of a table key: a number in Min..Max, or one of the named Enums.</summary>
    public class TableIndex
    {
        public string Name { get; set; }
        public long Min { get; set; }
        public long Max { get; set; }
        public Dictionary<string, uint> Enums { get; } = new Dictionary<string, uint>();

        public override string ToString()
        {
            return Name;
        }
    }
}
