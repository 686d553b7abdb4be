/*
 * Parses the configuration database XML into a list of chips, each holding its stores and its
 * subsystems, and each subsystem holding its keys by PSID. Read loads the file and checks the
 * root, then walks chip, store, subsystem and key elements in document order. ReadKey builds one
 * key's Metadata and calls itself for each structure field. Text, Number and Enum read attributes
 * with fallbacks, and Bad turns a fault into an InvalidDataException that names the element's
 * line. The first fault throws, so a caller never receives a partly read list.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml;
using System.Xml.Linq;

namespace TELDEDOR.Hyd.ConfigurationTools
{
    /// <summary>
    /// Reads the configuration database (*.sdb), an XML file:
    /// <code>
    /// &lt;configdb&gt;
    ///   &lt;chip name="..." rom="A06" label="system-version-label" date="2020-06-01" id="0x004A" description="..."&gt;
    ///     &lt;store device="15" id="1" size="8192" free="-1" paired="false"/&gt;   (list position p = layer p + 1)
    ///     &lt;subsystem name="APP" alias="Application" type="Uenergy" version="1" layer="0"&gt;
    ///       &lt;key psid="1" name="NAME" label="..." type="Simple|Enum|Structure|RawData|Internal"
    ///            simple="uint16|int8|String|..." format="unicode_string|mac_addr|HEXADECIMAL|..."
    ///            min=".." max=".." array="min-length" access="READ_WRITE" default="HTF value text"&gt;
    ///         &lt;enum name="OFF" value="0"/&gt;                        (Enum keys, in order)
    ///         &lt;field name="F" lsb="0" width="8" simple="uint8"/&gt;  (Structure keys; a field takes a key's attributes)
    ///         &lt;index name="channel" min="0" max="3"/&gt;            (table keys; may hold &lt;enum&gt;s)
    ///         &lt;default index="0"&gt;HTF value text&lt;/default&gt;     (default of one table entry)
    ///       &lt;/key&gt;
    ///     &lt;/subsystem&gt;
    ///   &lt;/chip&gt;
    /// &lt;/configdb&gt;
    /// </code>
    /// Numbers are decimal or 0x hex. A bad file throws <see cref="InvalidDataException"/> naming the fault.
    /// </summary>
    internal static class SdbReader
    {
        internal static List<Chip> Read(string path)
        {
            // Checking first gives a FileNotFoundException that names the path before any XML
            // parsing starts.
            if (!File.Exists(path))
            {
                throw new FileNotFoundException(string.Format(CultureInfo.InvariantCulture, "Database file '{0}' not found", path));
            }
            XElement root;
            try
            {
                root = XDocument.Load(path, LoadOptions.SetLineInfo).Root;
            }
            catch (XmlException ex)
            {
                // Only XML syntax errors are wrapped here; other I/O exceptions from Load pass
                // through unchanged.
                throw new InvalidDataException(string.Format(CultureInfo.InvariantCulture, "'{0}' is not a configuration database: {1}", Path.GetFileName(path), ex.Message));
            }
            // LocalName is compared, so a root element in any XML namespace still matches.
            if (root.Name.LocalName != "configdb")
            {
                throw new InvalidDataException(string.Format(CultureInfo.InvariantCulture, "'{0}' is not a configuration database: no <configdb> root", Path.GetFileName(path)));
            }
            List<Chip> chips = new List<Chip>();
            foreach (XElement c in root.Elements("chip"))
            {
                // name and label pass a null fallback, which makes them required: a chip without
                // either throws. An id such as "0x004A" reads as 74.
                Chip chip = new Chip
                {
                    Name = Text(c, "name", null),
                    RomName = Text(c, "rom", string.Empty),
                    SystemVersionLabel = Text(c, "label", null),
                    BuildDate = Text(c, "date", string.Empty),
                    SystemDescription = Text(c, "description", string.Empty),
                    ChipId = (ushort)Number(c, "id", 0),
                };
                foreach (XElement s in c.Elements("store"))
                {
                    // free defaults to -1 when absent. paired is true only for the exact text
                    // "true", so "True" reads as false.
                    chip.Stores.Add(new Store((ushort)Number(s, "device", 0), (ushort)Number(s, "id", 0),
                        (int)Number(s, "size", 0), (int)Number(s, "free", -1), Text(s, "paired", "false") == "true"));
                }
                foreach (XElement s in c.Elements("subsystem"))
                {
                    // A missing type falls back to RawMode, but a type text that names no member
                    // throws.
                    Subsystem subsystem = new Subsystem
                    {
                        Name = Text(s, "name", null),
                        Alias = Text(s, "alias", string.Empty),
                        Type = Enum<SubsystemTypes>(s, "type", SubsystemTypes.RawMode),
                        Version = (int)Number(s, "version", 0),
                        Layer = (int)Number(s, "layer", 0),
                    };
                    foreach (XElement k in s.Elements("key"))
                    {
                        Metadata key = ReadKey(k);
                        // PSIDs need only be unique within one subsystem, because each subsystem
                        // has its own Keys dictionary.
                        if (subsystem.Keys.ContainsKey(key.Psid))
                        {
                            throw Bad(k, "PSID " + key.Psid + " is used twice");
                        }
                        subsystem.Keys.Add(key.Psid, key);
                    }
                    chip.Subsystems.Add(subsystem);
                }
                chips.Add(chip);
            }
            return chips;
        }

        /// <summary>Builds the metadata of a key, or of a structure field, with its details.</summary>
        private static Metadata ReadKey(XElement k)
        {
            // Only Simple keys default to uint16; other kinds default to unknown, and Range gives
            // unknown the range 0..long.MaxValue.
            MetadataTypes type = Enum<MetadataTypes>(k, "type", MetadataTypes.Simple);
            SimpleElementTypes simple = Enum<SimpleElementTypes>(k, "simple",
                type == MetadataTypes.Simple ? SimpleElementTypes.uint16 : SimpleElementTypes.unknown);
            long min, max;
            // The type's range is used only where the element has no min or max attribute, so an
            // int8 key without them gets -128..127.
            Range(simple, out min, out max);
            Metadata key = new Metadata
            {
                Name = Text(k, "name", null),
                Psid = (int)Number(k, "psid", 0),
                Label = Text(k, "label", string.Empty),
                Format = Text(k, "format", string.Empty),
                MetadataType = type,
                SimpleType = simple,
                Min = Number(k, "min", min),
                Max = Number(k, "max", max),
                IsArray = k.Attribute("array") != null,
                ArrayMinLength = (int)Number(k, "array", 0),
                AccessRight = Enum<AccessRights>(k, "access", AccessRights.READ_WRITE),
            };
            // Kind is the upper-cased type name, so an Enum key gets "ENUM".
            MetadataDetails details = new MetadataDetails(type.ToString().ToUpperInvariant());
            foreach (XElement e in k.Elements("enum"))
            {
                // Enum names are dictionary keys, so a repeated name throws ArgumentException from
                // Add instead of a line-numbered error.
                details.Enums.Add(Text(e, "name", null), (int)Number(e, "value", 0));
            }
            foreach (XElement f in k.Elements("field"))
            {
                // A field element is read as a full key, so it needs a name, gets psid 0 when none
                // is given, and may hold its own fields, enums and indexes.
                details.StructFields.Add(new StructField
                {
                    MetaData = ReadKey(f),
                    ElemLsbBitPos = (int)Number(f, "lsb", 0),
                    ElemBitWidth = (int)Number(f, "width", 0),
                });
            }
            foreach (XElement i in k.Elements("index"))
            {
                // An index without min or max gets 0 for that bound, so with neither it allows
                // only 0.
                TableIndex index = new TableIndex { Name = Text(i, "name", null), Min = Number(i, "min", 0), Max = Number(i, "max", 0) };
                foreach (XElement e in i.Elements("enum"))
                {
                    index.Enums.Add(Text(e, "name", null), (uint)Number(e, "value", 0));
                }
                details.TableIndexes.Add(index);
            }
            // Only KnownDetails is set here; Details stays null until GetMetadataDetails copies it
            // across.
            key.KnownDetails = details;
            // The default attribute is stored under the empty index text, as a key without indexes
            // expects.
            if (k.Attribute("default") != null)
            {
                key.Defaults[string.Empty] = k.Attribute("default").Value;
            }
            foreach (XElement d in k.Elements("default"))
            {
                // A default element without an index attribute also uses the empty text, so it
                // replaces the attribute's value. Element text is trimmed, but attribute text is
                // kept as written.
                key.Defaults[Text(d, "index", string.Empty)] = d.Value.Trim();
            }
            return key;
        }

        /// <summary>The value range of a simple type, used where the database gives none.</summary>
        private static void Range(SimpleElementTypes type, out long min, out long max)
        {
            // Unsigned and non-numeric types start at 0; only the signed cases below change min.
            min = 0;
            switch (type)
            {
                case SimpleElementTypes.uint8: max = byte.MaxValue; break;
                case SimpleElementTypes.uint16: max = ushort.MaxValue; break;
                case SimpleElementTypes.uint32: max = uint.MaxValue; break;
                case SimpleElementTypes.int8: min = sbyte.MinValue; max = sbyte.MaxValue; break;
                case SimpleElementTypes.int16: min = short.MinValue; max = short.MaxValue; break;
                case SimpleElementTypes.int32: min = int.MinValue; max = int.MaxValue; break;
                case SimpleElementTypes.int64: min = long.MinValue; max = long.MaxValue; break;
                // String keys are limited to 0..255.
                case SimpleElementTypes.String: max = 255; break;
                default: max = long.MaxValue; break;
            }
        }

        private static string Text(XElement e, string name, string fallback)
        {
            XAttribute a = e.Attribute(name);
            // A null fallback marks the attribute as required. An attribute that is present but
            // empty returns the empty string.
            if (a == null && fallback == null)
            {
                throw Bad(e, "attribute '" + name + "' is missing");
            }
            return a == null ? fallback : a.Value;
        }

        private static long Number(XElement e, string name, long fallback)
        {
            XAttribute a = e.Attribute(name);
            // An empty attribute counts as absent, but one holding only spaces is trimmed to an
            // empty string, fails to parse and throws.
            if (a == null || a.Value.Length == 0)
            {
                return fallback;
            }
            string v = a.Value.Trim();
            long result;
            // "0x1F" is read as hex and gives 31. Decimal text may carry a sign, so "-5" gives -5.
            // Hex text may not, and "0x" alone fails and throws.
            bool ok = v.StartsWith("0x", StringComparison.OrdinalIgnoreCase)
                ? long.TryParse(v.Substring(2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out result)
                : long.TryParse(v, NumberStyles.Integer, CultureInfo.InvariantCulture, out result);
            if (!ok)
            {
                throw Bad(e, "'" + v + "' is not a number (" + name + ")");
            }
            return result;
        }

        private static T Enum<T>(XElement e, string name, T fallback) where T : struct
        {
            XAttribute a = e.Attribute(name);
            T result;
            if (a == null)
            {
                return fallback;
            }
            // This two-argument overload matches names case-sensitively. It also accepts numeric
            // text such as "3", even when no member has that value.
            if (!System.Enum.TryParse(a.Value, out result))
            {
                throw Bad(e, "'" + a.Value + "' is not a " + typeof(T).Name);
            }
            return result;
        }

        private static InvalidDataException Bad(XElement e, string what)
        {
            IXmlLineInfo line = e;
            return new InvalidDataException(string.Format(CultureInfo.InvariantCulture, "Configuration database, line {0}: <{1}> {2}",
                line.HasLineInfo() ? line.LineNumber : 0, e.Name.LocalName, what));
        }
    }
}
