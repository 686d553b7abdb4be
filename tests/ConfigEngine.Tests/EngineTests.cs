/*
 * Exercises the configuration engine directly against the example database, with no window. A
 * metadata provider answers questions about chips, subsystems and keys, and a facade holds a
 * system's defaults and layered values. xUnit builds a new instance for each test, so each test
 * gets a facade freshly opened on fht_a06_r1 and loaded blank, and values from one test never
 * reach another. Text values pass through HtfText, which parses and prints the form that SetValue
 * and GetValue exchange.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using TELDEDOR.HostTools.ConfigApp;
using TELDEDOR.Hyd.ConfigurationTools;
using Xunit;

public class EngineTests
{
    /// <summary>
    /// The path is relative, so the database must sit in a ConfigData folder under the run's
    /// working directory.
    /// </summary>
    private static readonly string Db = Path.Combine("ConfigData", "example.sdb");
    private readonly NetMetadataProvider mProvider = new NetMetadataProvider(Db);
    private readonly FrameworkFacade mFacade = new FrameworkFacade(Db);
    private readonly List<Subsystem> mSubsystems;

    public EngineTests()
    {
        mSubsystems = Open(mFacade, "fht_a06_r1");
    }

    /// <summary>
    /// The steps run in order: set the owning chip, feed its subsystems to ReloadKnownDefaults,
    /// then LoadBlank starts an empty workspace. If LoadBlank returns false, every test fails
    /// during construction.
    /// </summary>
    private List<Subsystem> Open(FrameworkFacade facade, string label)
    {
        // Single throws if the label is missing from the database or appears twice.
        facade.OwningChip = mProvider.GetChips().Single(c => c.SystemVersionLabel == label);
        List<Subsystem> subsystems = mProvider.GetSubsystems(label);
        facade.ReloadKnownDefaults(subsystems);
        Assert.True(facade.LoadBlank());
        return subsystems;
    }

    private Subsystem Sub(string name) => mSubsystems.Single(s => s.Name == name);

    private Metadata Key(string subsystem, string name)
    {
        Subsystem s = Sub(subsystem);
        // The key is found by system label, subsystem version and type, then by name.
        // GetMetadataDetails then fills key.Details, which callers read from the returned object.
        Metadata key = mProvider.GetMetadatas("fht_a06_r1", s.Version, s.Type).Values.Single(k => k.Name == name);
        mProvider.GetMetadataDetails(s, key);
        return key;
    }

    /// <summary>
    /// A new GUID on each call keeps paths apart; Temp("missing.sdb") gives a path no file was ever
    /// written to.
    /// </summary>
    private static string Temp(string name) => Path.Combine(Path.GetTempPath(), "ConfigEngine.Tests." + Guid.NewGuid().ToString("N") + name);

    [Fact]
    public void DatabaseGivesChipsSubsystemsKeysAndDefaults()
    {
        // An empty last error right after construction shows that opening the database reported
        // nothing.
        Assert.Equal("", mFacade.GetLastError());
        Assert.Equal(new[] { "fht_a06_r1", "amb_b01_r2", "crs_c02_r1" }, mProvider.GetChips().Select(c => c.SystemVersionLabel));
        Assert.Equal(0x0110, mProvider.GetChips()[0].ChipId);
        Assert.Equal(new[] { "APP", "AUDIO" }, mSubsystems.Select(s => s.Name));
        Metadata mode = Key("APP", "POWER_MODE");
        Assert.Equal(new[] { "OFF", "LOW", "FULL" }, mode.Details.Enums.Keys);
        Metadata link = Key("APP", "LINK_CONFIG");
        Assert.Equal(new[] { 0, 1, 8 }, link.Details.StructFields.Select(f => f.ElemLsbBitPos));
        Assert.NotNull(link.Details.StructFields[0].MetaData.Details);
        Assert.Equal(3, Key("APP", "CHANNEL_GAIN").Details.TableIndexes[0].Max);
        Assert.Equal(MetadataTypes.Internal, Key("APP", "FACTORY_CAL").MetadataType);
        // GetDefault takes a PSID and table indexes. PSID 8 is CHANNEL_GAIN, and index 1 picks one
        // entry, printed as name = value.
        Assert.Equal("CHANNEL_GAIN = -3", mFacade.GetDefault(Sub("APP"), 8, new[] { 1 }));
        Assert.True(mFacade.HasAnyDefault(Sub("APP"), 8));
        Assert.False(mFacade.HasAnyDefault(Sub("AUDIO"), 999));
        // Store device IDs come back in this order; 15 and 4 appear again below as SetValue's
        // fourth argument.
        Assert.Equal(new ushort[] { 15, 4, 0 }, mFacade.GetStores().Select(s => s.DeviceId));
        // With no arguments, HasValue asks whether anything is set. A blank load leaves it false,
        // and later tests repeat this call to show that refused writes left nothing behind.
        Assert.False(mFacade.HasValue());
    }

    [Fact]
    public void ProviderAndFacadeReportBadDatabases()
    {
        string broken = Temp(".sdb");
        File.WriteAllText(broken, "<configdb><chip name='x'>");
        string badNumber = Temp(".sdb");
        File.WriteAllText(badNumber, "<configdb><chip name='x' label='y' id='zz'/></configdb>");
        // Three failures are covered: a path that was never created, XML cut off mid-element, and
        // a chip whose id is not a number.
        foreach (string db in new[] { Temp("missing.sdb"), broken, badNumber })
        {
            // The provider reports failure by returning null and leaving the reason in the static
            // LastFrameworkError. A facade built on the same file reports it through GetLastError.
            Assert.Null(new NetMetadataProvider(db).GetChips());
            Assert.NotEqual("", MetadataHelpers.LastFrameworkError);
            Assert.NotEqual("", new FrameworkFacade(db).GetLastError());
        }
        // For the non-numeric id, the facade's error names the line in the file.
        Assert.Contains("line 1", new FrameworkFacade(badNumber).GetLastError());
        Assert.Null(mProvider.GetSubsystems("no_such_system"));
        Assert.Contains("no_such_system", MetadataHelpers.LastFrameworkError);
        Assert.Null(mProvider.GetMetadatas("amb_b01_r2", 1, SubsystemTypes.AUDIO));
    }

    // Each value shape: HtfText reads the text, writes it as the key editor shows it, the engine
    // keeps it in a layer, and what comes back reads as the same value.
    [Theory]
    [InlineData("BATTERY_MV", "4100", "4100")]
    [InlineData("TX_POWER", "-7", "-7")]
    [InlineData("POWER_MODE", "1", "LOW")]
    [InlineData("DEVICE_NAME", "\"Hall\"", "\"Hall\"")]
    [InlineData("BD_ADDR", "00:11:22:33:44:55", "00:11:22:33:44:55")]
    [InlineData("PAIRING_KEY", "[ 0a 0b ]", "[ 0A 0B ]")]
    [InlineData("VOLUME_STEPS", "{ 1, 0x2 }", "0x0002")]
    [InlineData("LINK_CONFIG", "{ 0, 2, 0x10 }", "0x0010")]
    [InlineData("SERIAL_BLOB", "% [ 01 ] [ 02 03 ] %", "[ 02 03 ]")]
    [InlineData("LINK_CONFIG", "% 0x0001 0x0310%", "0x0310")]
    public void ValueShapesRoundTripThroughTheWorkspace(string name, string text, string expected)
    {
        Metadata key = Key("APP", name);
        HtfText htf = new HtfText(key);
        KeyValuePair<string, object> value;
        // If parsing fails, the assertion message shows the parsed value.
        Assert.True(htf.Deserialize(name + " = " + text, out value), Convert.ToString(value.Value));
        string shown = htf.Serialize(value, HtfText.CommentStyles.FieldNames | HtfText.CommentStyles.ValueRange).Trim().Replace("\\\r", Environment.NewLine);
        // expected is only a substring. Input 1 for POWER_MODE prints as its enum name LOW, and
        // bytes print in upper case (0a becomes 0A). For structures and %-layered text, the check
        // finds the last field or entry; for example, { 0, 2, 0x10 } shows 0x0010.
        Assert.Contains(expected, shown);
        // The value is written with store 4, label 0x1001 and layer index 2, matching the MTP
        // 0x1001 layer the window lists. On failure, the message carries the facade's error.
        Assert.True(mFacade.SetValue(Sub("APP"), key.Psid, null, 4, 0x1001, 2, shown), mFacade.GetLastError());
        Assert.True(mFacade.HasValue(Sub("APP"), key.Psid, 2));
        KeyValuePair<string, object> back;
        Assert.True(htf.Deserialize(mFacade.GetValue(Sub("APP"), key.Psid, null, 2), out back));
        // Both sides are compared as comment-free prints, so equality is judged on the text form,
        // not on the objects.
        Assert.Equal(htf.Serialize(value, HtfText.CommentStyles.None), htf.Serialize(back, HtfText.CommentStyles.None));
    }

    [Fact]
    public void MalformedValuesAreRefusedWithTheirError()
    {
        Subsystem app = Sub("APP");
        // PSID 5 is VOLUME_STEPS. An unclosed brace is refused, and so is a line naming another
        // key. PSID 1, DEVICE_NAME, refuses an unterminated quote.
        Assert.False(mFacade.SetValue(app, 5, null, 15, 1, 1, "{ 1, 2"));
        Assert.Contains("Malformed value for VOLUME_STEPS", mFacade.GetLastError());
        Assert.False(mFacade.SetValue(app, 5, null, 15, 1, 1, "TX_POWER = 1"));
        Assert.Contains("'TX_POWER' is not the key VOLUME_STEPS", MetadataHelpers.LastFrameworkError);
        Assert.False(mFacade.SetValue(app, 1, null, 15, 1, 1, "\"open"));
        Assert.False(mFacade.HasValue());
        KeyValuePair<string, object> value;
        Assert.False(new HtfText(Key("APP", "TX_POWER")).Deserialize("TX_POWER = minus one", out value));
        Assert.False(new HtfText(Key("APP", "PAIRING_KEY")).Deserialize("PAIRING_KEY = 0a 0b", out value));

        string file = Temp(".htf");
        File.WriteAllText(file, "[APP]\nTX_POWER = 1\nNO_SUCH_KEY = 2\n");
        Assert.False(mFacade.LoadText(file, true));
        Assert.Contains("line 3: unknown key NO_SUCH_KEY", mFacade.GetLastError());
        File.WriteAllText(file, "TX_POWER = 1\n");
        Assert.False(mFacade.LoadText(file, true));
        // A key placed before any header is refused too, and neither failed load leaves values
        // behind.
        Assert.Contains("outside a [subsystem]", mFacade.GetLastError());
        Assert.False(mFacade.HasValue());
    }

    [Fact]
    public void RawAudioKeysComeBackAsPopulatedRawMetadata()
    {
        // 0x1234 is 4660 in decimal, and GetValue prints the raw key under that number.
        Metadata raw = mProvider.GetMetadataByPsid("fht_a06_r1", SubsystemTypes.AUDIO, 0x1234);
        Assert.Equal(MetadataTypes.RawData, raw.MetadataType);
        // A PSID just past 0xFFFF returns null, while PSID 256 returns a named key rather than a
        // raw one.
        Assert.Null(mProvider.GetMetadataByPsid("fht_a06_r1", SubsystemTypes.AUDIO, 0x10000));
        Assert.Equal("SPEAKER_GAIN", mProvider.GetMetadataByPsid("fht_a06_r1", SubsystemTypes.AUDIO, 256).Name);
        Assert.True(mFacade.SetValue(Sub("AUDIO"), raw.Psid, null, 15, 1, (int)LayerIndex.LAYER_1, "[ 00 00 ]"));
        // A raw value prints between % marks, named by its decimal PSID.
        Assert.Equal("4660 = % [ 00 00 ] %", mFacade.GetValue(Sub("AUDIO"), raw.Psid, null, 1));
        // Only subsystems with raw values set list entries, keyed by PSID: AUDIO has 4660 and APP
        // has none.
        Assert.Equal(new[] { 4660 }, mFacade.GetPopulatedRawmodeMetadata(Sub("AUDIO")).Keys);
        Assert.Empty(mFacade.GetPopulatedRawmodeMetadata(Sub("APP")));
        KeyValuePair<string, object> value;
        Assert.True(new HtfText(raw).Deserialize(mFacade.GetValue(Sub("AUDIO"), raw.Psid, null, 1), out value));
    }

    // The rules reach into structure fields (their bit width), array items and hex for a signed
    // type; comments go, but not a "#" inside quotes.
    [Fact]
    public void ValueRulesCoverFieldsArrayItemsHexAndComments()
    {
        Subsystem app = Sub("APP");
        // PSID 6 is LINK_CONFIG, and its ENABLE field allows only 0..1, so 2 is refused; 128 is
        // refused for the second field.
        Assert.False(mFacade.SetValue(app, 6, null, 15, 1, 1, "{ 2, 5, 0x0200 }"));
        Assert.Equal("LINK_CONFIG.ENABLE: 2 is outside 0..1", mFacade.GetLastError());
        Assert.False(mFacade.SetValue(app, 6, null, 15, 1, 1, "{ 1, 128, 0x0200 }"));
        // VOLUME_STEPS items allow 0..65535, so 0x10000 is one over the limit.
        Assert.False(mFacade.SetValue(app, 5, null, 15, 1, 1, "{ 1, 0x10000 }"));
        Assert.Equal("VOLUME_STEPS: 0x10000 is outside 0..65535", MetadataHelpers.LastFrameworkError);
        // PSID 4, TX_POWER, refuses 0xE0 and PSID 3 refuses 256, while 0xFC with an inline comment
        // is accepted and reads back in hex without the comment.
        Assert.False(mFacade.SetValue(app, 4, null, 15, 1, 1, "0xE0"));
        Assert.False(mFacade.SetValue(app, 3, null, 15, 1, 1, "256"));
        Assert.False(mFacade.HasValue());
        Assert.True(mFacade.SetValue(app, 4, null, 15, 1, 1, "0xFC /* -4 */"));
        Assert.Equal("TX_POWER = 0xFC", mFacade.GetValue(app, 4, null, 1));
        // A # after the closing quote starts a comment, but the # inside the quoted name is kept.
        Assert.True(mFacade.SetValue(app, 1, null, 15, 1, 1, "\"Room #1\"   # a comment"));
        Assert.Equal("DEVICE_NAME = \"Room #1\"", mFacade.GetValue(app, 1, null, 1));
        // The enum name is accepted in lower case.
        Assert.True(mFacade.SetValue(app, 3, null, 15, 1, 1, "low"));
    }
}
