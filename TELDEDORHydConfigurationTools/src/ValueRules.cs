using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace TELDEDOR.Hyd.ConfigurationTools
{
    /// <summary>
    /// Checks an HTF value (comments removed) against its key's metadata: each number lies within
    /// the key's Min..Max and fits its type (a structure field: its bit width), and each enum name is
    /// one the key defines. Arrays check every item, structures each field in order. Raw values
    /// ("% ... %"), octet strings ("[ .. ]") and string keys are left to their syntax.
    /// </summary>
    internal static class ValueRules
    {
        /// <summary>The first value that breaks the key's rules, as an error text; null when none does.</summary>
        internal static string Check(Metadata key, string text)
        {
            return Check(key, key.Name, text, 0, key.IsArray);
        }

        private static string Check(Metadata key, string name, string text, int bitWidth, bool array)
        {
            text = text.Trim();
            if (text.StartsWith("%", StringComparison.Ordinal) || text.StartsWith("[", StringComparison.Ordinal)
                || key.MetadataType == MetadataTypes.RawData || key.MetadataType == MetadataTypes.Internal
                || (key.MetadataType == MetadataTypes.Simple && key.SimpleType == SimpleElementTypes.String))
            {
                return null;
            }
            if (array || key.MetadataType == MetadataTypes.Structure)
            {
                List<string> items = Items(text);
                List<StructField> fields = key.KnownDetails == null ? new List<StructField>() : key.KnownDetails.StructFields;
                for (int i = 0; i < items.Count; i++)
                {
                    string error = array ? Check(key, name, items[i], bitWidth, false)
                        : i < fields.Count ? Check(fields[i].MetaData, name + "." + fields[i].MetaData.Name, items[i], fields[i].ElemBitWidth, fields[i].MetaData.IsArray)
                        : null;
                    if (error != null)
                    {
                        return error;
                    }
                }
                return null;
            }
            decimal number;
            if (!Number(key, text, bitWidth, out number))
            {
                if (key.MetadataType == MetadataTypes.Enum && key.KnownDetails != null)
                {
                    return key.KnownDetails.Enums.Keys.Any(e => string.Equals(e, text, StringComparison.OrdinalIgnoreCase)) ? null
                        : string.Format(CultureInfo.InvariantCulture, "{0}: '{1}' is not one of {2}", name, text, string.Join(", ", key.KnownDetails.Enums.Keys));
                }
                return string.Format(CultureInfo.InvariantCulture, "{0}: '{1}' is not a number", name, text);
            }
            decimal min, max;
            TypeRange(key.SimpleType, bitWidth, out min, out max);
            min = Math.Max(min, key.Min);
            max = Math.Min(max, key.Max);
            return number >= min && number <= max ? null
                : string.Format(CultureInfo.InvariantCulture, "{0}: {1} is outside {2}..{3}", name, text, min, max);
        }

        /// <summary>The items of a braced list ("{ a, {b, c}, d }"), split at its own commas; other text is one item.</summary>
        private static List<string> Items(string text)
        {
            List<string> items = new List<string>();
            if (!text.StartsWith("{", StringComparison.Ordinal) || !text.EndsWith("}", StringComparison.Ordinal))
            {
                items.Add(text);
                return items;
            }
            int depth = 0, start = 1;
            bool quote = false;
            for (int i = 1; i < text.Length - 1; i++)
            {
                char c = text[i];
                quote = c == '"' ? !quote : quote;
                depth += quote ? 0 : c == '{' || c == '[' ? 1 : c == '}' || c == ']' ? -1 : 0;
                if (!quote && depth == 0 && c == ',')
                {
                    items.Add(text.Substring(start, i - start));
                    start = i + 1;
                }
            }
            string last = text.Substring(start, text.Length - 1 - start);
            if (last.Trim().Length > 0 || items.Count > 0)
            {
                items.Add(last);
            }
            return items;
        }

        /// <summary>
        /// Reads a decimal or 0x hex number (an unsigned "U" suffix allowed). Hex for a signed type
        /// is a bit pattern of the type's width, so 0xFC for an int8 is -4.
        /// </summary>
        private static bool Number(Metadata key, string text, int bitWidth, out decimal number)
        {
            text = text.TrimEnd('U', 'u');
            ulong hex;
            if (text.StartsWith("0x", StringComparison.OrdinalIgnoreCase))
            {
                bool ok = ulong.TryParse(text.Substring(2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, out hex);
                number = hex;
                decimal min, max;
                TypeRange(key.SimpleType, bitWidth, out min, out max);
                if (min < 0 && number > max && number <= 2 * max + 1)
                {
                    number -= 2 * (max + 1);
                }
                return ok;
            }
            return decimal.TryParse(text, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out number);
        }

        /// <summary>The values a type holds in its width (a structure field's bit width, else the type's own).</summary>
        private static void TypeRange(SimpleElementTypes type, int bitWidth, out decimal min, out decimal max)
        {
            string typeName = type.ToString();
            int width = typeName.StartsWith("uint", StringComparison.Ordinal) ? int.Parse(typeName.Substring(4), CultureInfo.InvariantCulture)
                : typeName.StartsWith("int", StringComparison.Ordinal) ? int.Parse(typeName.Substring(3), CultureInfo.InvariantCulture) : 64;
            width = bitWidth > 0 ? Math.Min(bitWidth, 64) : width;
            decimal span = (decimal)(1UL << (width - 1)) * 2;
            bool signed = typeName.StartsWith("int", StringComparison.Ordinal);
            min = signed ? -span / 2 : 0;
            max = (signed ? span / 2 : span) - 1;
        }
    }
}
