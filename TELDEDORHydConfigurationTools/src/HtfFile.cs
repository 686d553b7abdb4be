using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace TELDEDOR.Hyd.ConfigurationTools
{
    /// <summary>
    /// The HTF text file: key values by subsystem section.
    /// <code>
    /// # a line comment          /* a block comment */
    /// [APP]                     the keys below are in subsystem APP, in the highest device store layer
    /// [APP:2]                   ... or in layer 2
    /// DEVICE_NAME = "Headset"   a key by name, "=", its value in the per-key HTF grammar
    /// CHANNEL_GAIN.1 = -3       a table key's entry, by index (several indexes: .1.3)
    /// 4660 = % [ 00 01 ] %      a key by decimal PSID (raw keys)
    /// TX_POWER = 3   # note     comments are no part of the value (a "#" inside quotes is)
    /// LINK = { 1, \             a value goes on over lines ending in "\", and while a
    ///        0x0100 }           brace, bracket, quote or "%" is open
    /// </code>
    /// </summary>
    internal static class HtfFile
    {
        private static readonly Regex Section = new Regex(@"^\[\s*([A-Za-z_][A-Za-z0-9_]*)\s*(?::\s*(\d+))?\s*\]$");
        private static readonly Regex KeyId = new Regex(@"^[A-Za-z0-9_]+(\.[0-9]+)*$");

        /// <summary>Reads the file's values as (layer, (key, value)); returns the error, or null.</summary>
        internal static string Read(FrameworkFacade facade, string file, out List<KeyValuePair<int, KeyValuePair<WorkspaceKey, string>>> values)
        {
            values = new List<KeyValuePair<int, KeyValuePair<WorkspaceKey, string>>>();
            string[] lines;
            try
            {
                lines = File.ReadAllLines(file);
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
            {
                return ex.Message;
            }
            Subsystem subsystem = null;
            int layer = facade.TextLayer();
            for (int i = 0; i < lines.Length; i++)
            {
                string where = string.Format(CultureInfo.InvariantCulture, "{0}, line {1}: ", Path.GetFileName(file), i + 1);
                string line = lines[i].Trim();
                Match section = Section.Match(line);
                if (section.Success)
                {
                    subsystem = facade.FindByName(section.Groups[1].Value);
                    layer = section.Groups[2].Success ? int.Parse(section.Groups[2].Value, CultureInfo.InvariantCulture) : facade.TextLayer();
                    string error = subsystem == null ? "unknown subsystem " + section.Groups[1].Value : facade.CheckLayer(layer);
                    if (error != null)
                    {
                        return where + error;
                    }
                    continue;
                }
                // An entry (or a comment) runs over continued lines and while something is open.
                string entry = lines[i];
                bool open;
                int equals;
                while (true)
                {
                    bool continued = entry.TrimEnd().EndsWith("\\", StringComparison.Ordinal);
                    if (continued)
                    {
                        entry = entry.TrimEnd();
                        entry = entry.Substring(0, entry.Length - 1);
                    }
                    Scan(entry, out open, out equals);
                    if ((!continued && !open) || i + 1 >= lines.Length)
                    {
                        break;
                    }
                    entry += "\n" + lines[++i];
                }
                if (Scan(entry, out open, out equals) == string.Empty)
                {
                    continue;
                }
                if (equals < 0)
                {
                    return where + "'=' missing";
                }
                if (subsystem == null)
                {
                    return where + "key outside a [subsystem] section";
                }
                string[] id = entry.Substring(0, equals).Trim().Split('.');
                int psid;
                if (!int.TryParse(id[0], NumberStyles.None, CultureInfo.InvariantCulture, out psid))
                {
                    Metadata key = subsystem.Keys.Values.FirstOrDefault(k => string.Equals(k.Name, id[0], StringComparison.OrdinalIgnoreCase));
                    if (key == null)
                    {
                        return where + "unknown key " + id[0] + " in " + subsystem.Name;
                    }
                    psid = key.Psid;
                }
                string valueError;
                string value = ValueText(subsystem, psid, entry, out valueError);
                if (value == null)
                {
                    return where + valueError;
                }
                WorkspaceKey workspaceKey = new WorkspaceKey(subsystem.Name, psid, string.Join(".", id.Skip(1)));
                values.Add(new KeyValuePair<int, KeyValuePair<WorkspaceKey, string>>(layer, new KeyValuePair<WorkspaceKey, string>(workspaceKey, value)));
            }
            return null;
        }

        /// <summary>Writes every store layer's values, by layer and subsystem.</summary>
        internal static void Write(FrameworkFacade facade, string file)
        {
            StringBuilder text = new StringBuilder();
            text.AppendLine("# Key values" + (facade.OwningChip == null ? string.Empty : " of " + facade.OwningChip.SystemVersionLabel));
            for (int layer = 1; layer <= (int)LayerIndex.Highest; layer++)
            {
                foreach (IGrouping<string, KeyValuePair<WorkspaceKey, string>> subsystemValues in facade.Layer(layer).GroupBy(v => v.Key.Subsystem))
                {
                    Subsystem subsystem = facade.FindByName(subsystemValues.Key) ?? new Subsystem { Name = subsystemValues.Key };
                    text.AppendLine();
                    text.AppendLine(layer == facade.TextLayer() ? "[" + subsystem.Name + "]"
                        : string.Format(CultureInfo.InvariantCulture, "[{0}:{1}]", subsystem.Name, layer));
                    foreach (KeyValuePair<WorkspaceKey, string> value in subsystemValues)
                    {
                        string id = FrameworkFacade.KeyName(subsystem, value.Key.Psid) + (value.Key.Index.Length > 0 ? "." + value.Key.Index : string.Empty);
                        text.AppendLine(id + " = " + value.Value.Replace("\n", "\\" + Environment.NewLine));
                    }
                }
            }
            File.WriteAllText(file, text.ToString());
        }

        /// <summary>
        /// The value part of HTF text given for a key ("value", or "name = value" with the key's
        /// name or decimal PSID), without comments, its lines trimmed; a raw key's value is put in
        /// raw form ("% ... %"). Returns null and the error for another key's name, no value,
        /// unbalanced text, or a value outside the key's rules (<see cref="ValueRules"/>).
        /// </summary>
        internal static string ValueText(Subsystem subsystem, int psid, string text, out string error)
        {
            string name = FrameworkFacade.KeyName(subsystem, psid);
            bool open;
            int equals;
            StringBuilder bare = new StringBuilder();
            Scan(text.Replace("\r\n", "\n").Replace('\r', '\n').Replace("\\\n", "\n"), out open, out equals, bare);
            text = string.Join("\n", bare.ToString().Split('\n').Select(l => l.TrimEnd())).Trim();
            error = Scan(text, out open, out equals);
            error = error == string.Empty ? "no value" : error;
            if (equals > 0 && KeyId.IsMatch(text.Substring(0, equals).Trim()))
            {
                string id = text.Substring(0, equals).Trim().Split('.')[0];
                if (id != psid.ToString(CultureInfo.InvariantCulture) && !string.Equals(id, name, StringComparison.OrdinalIgnoreCase))
                {
                    error = string.Format(CultureInfo.InvariantCulture, "'{0}' is not the key {1}", id, name);
                    return null;
                }
                text = text.Substring(equals + 1).Trim();
            }
            if (error == null && open)
            {
                error = "a brace, bracket, quote, comment or '%' is not closed";
            }
            if (error == null && text.Length == 0)
            {
                error = "no value";
            }
            if (error != null)
            {
                error = string.Format(CultureInfo.InvariantCulture, "Malformed value for {0}: {1}", name, error);
                return null;
            }
            Metadata key = null;
            bool raw = subsystem.Type == SubsystemTypes.RawMode || !subsystem.Keys.TryGetValue(psid, out key) || key.MetadataType == MetadataTypes.RawData;
            error = raw ? null : ValueRules.Check(key, text);
            if (error != null)
            {
                return null;
            }
            return raw && !text.StartsWith("%", StringComparison.Ordinal) ? "% " + text + " %" : text;
        }

        /// <summary>
        /// Scans HTF text outside quotes and comments: gives the first "=" (or -1), whether a brace,
        /// bracket, quote, block comment or raw "%" is still open, and returns an error for a
        /// closing brace or bracket with none open ("" when the text is only comments and space).
        /// Given bare, it adds the text scanned without its comments.
        /// </summary>
        private static string Scan(string text, out bool open, out int equals, StringBuilder bare = null)
        {
            int braces = 0, brackets = 0, percents = 0;
            bool quote = false, content = false;
            open = false;
            equals = -1;
            for (int i = 0; i < text.Length; i++)
            {
                char c = text[i];
                if (quote)
                {
                    quote = c != '"';
                    bare?.Append(c);
                    continue;
                }
                if (c == '#')
                {
                    int end = text.IndexOf('\n', i);
                    i = end < 0 ? text.Length : end;
                    bare?.Append(end < 0 ? string.Empty : "\n");
                    continue;
                }
                if (c == '/' && i + 1 < text.Length && text[i + 1] == '*')
                {
                    int end = text.IndexOf("*/", i + 2, StringComparison.Ordinal);
                    if (end < 0)
                    {
                        bare?.Append(text.Substring(i));
                        open = true;
                        return content ? null : string.Empty;
                    }
                    i = end + 1;
                    bare?.Append(' ');
                    continue;
                }
                bare?.Append(c);
                content |= !char.IsWhiteSpace(c);
                switch (c)
                {
                    case '"': quote = true; break;
                    case '{': braces++; break;
                    case '}': braces--; break;
                    case '[': brackets++; break;
                    case ']': brackets--; break;
                    case '%': percents++; break;
                    case '=': equals = equals < 0 ? i : equals; break;
                }
                if (braces < 0 || brackets < 0)
                {
                    return "a closing " + c + " has no opening one";
                }
            }
            open = quote || braces > 0 || brackets > 0 || percents % 2 != 0;
            return content ? null : string.Empty;
        }
    }
}
