// Command codes, connection kinds, accessory/radio information and the Bluetooth (AT, Nibbler) helpers.
using System.Collections.Generic;
using System.Linq;

namespace accyUtils
{
    public static partial class AccyUtils
    {
        public enum ConnectionType { USB, Usb = USB, Bluetooth }

        public class AccessoryInfo
        {
            public ushort xnl_address;
            public Dictionary<string, string> info = new Dictionary<string, string>();
        }

        public class RadioInfo
        {
            public Dictionary<string, string> info = new Dictionary<string, string>();
        }

        public class TestCommands
        {
            /// <summary>Reply groups (the type byte of a device reply): 0 answers a granted command, 12 a refused profile change.</summary>
            public enum Commands : byte
            {
                ENABLE_ACCESS_COMMAND = 0, SET_AUDIO_PROFILE = 1, SET_CUNTOM_AUDIO_PROFILE_OEM_MSG = 2,
                BLUETOOTH_SCAN_COMMAND = 3, BLUETOOTH_CONNECT_COMMAND = 4, BLUETOOTH_DISCONNECT_COMMAND = 5,
                BLUETOOTH_PAIR_COMMAND = 6, GET_LEVEL_CAL = 7, TRANSMIT_BLOCKING_TONE = 8, SET_LEVEL_CAL = 9,
                CHANGE_CHARGER_MODE = 11, GET_AUDIO_PROFILE = 12, ADJUST_PWM_LEVEL = 13, SET_SOFTWARE_VAR_MSG = 14,
                GET_SOFTWARE_VAR_MSG = 15, BLUETOOTH_LINK_COMMAND = 16, TRANSMIT_ENCODED_UART = 17,
                GET_LED_PATTERN = 18, SET_LED_PATTERN = 19
            }

            /// <summary>First payload byte of the audio requests: [AUDIO_SENS, set?, profile] and [AUDIO_CUSTOM, address, length, data].</summary>
            public enum AudioSetting : byte { AUDIO_SENS = 0x20, AUDIO_CUSTOM = 0x21 }

            /// <summary>Access level asked for with its password ("Factory" / "Public").</summary>
            public enum Access_Types : byte { Atmel = 1, PUBLIC = 3 }

            /// <summary>Codeplug read/write; the device answers 0x84 / 0x85.</summary>
            public enum Device_Common_Commands : byte { readcp = 0x04, writecp = 0x05 }

            /// <summary>Header bytes of a codeplug request: command group, request kind, codeplug layout version.</summary>
            public enum Acmp_Definitions : byte { acmp_test_mode_cmd = 0, acmp_request_command = 0, acmp_version = 0, acmp_version_1 = 1 }
        }

        public static class Bluetooth
        {
            public enum States { START, CMD_SET_HF, GET_MODEL_NAME, CMD_SET_XCMP_MODE_0, CMD_SET_NIBBLER_MODE_0, CMD_XCMP_MODE_SPECIFIC, IDLE }

            public static readonly byte[] AT_CKPD = StrToByteArray("AT+CKPD=200\r");
            public static readonly byte[] AT_CGMM = StrToByteArray("AT+CGMM\r");
            public static readonly byte[] AT_XCMP_0 = StrToByteArray("AT+XCMP=0\r");
            public static readonly byte[] AT_NIBBLER_0 = StrToByteArray("AT+NIBBLER=0\r");
            public static readonly byte[] OK = StrToByteArray("OK\r\n");

            /// <summary>Nibbler link coding: every byte goes out as two bytes 0x30 + high nibble, 0x30 + low nibble.</summary>
            public static byte[] NiblerEncode(byte[] data)
            {
                return data.SelectMany(b => new[] { (byte)(0x30 + (b >> 4)), (byte)(0x30 + (b & 0x0F)) }).ToArray();
            }

            /// <summary>Reverses NiblerEncode; bytes outside 0x30-0x3F (line noise, CR/LF) are dropped.</summary>
            public static byte[] NiblerDecode(byte[] data)
            {
                byte[] nibbles = data.Where(b => b >= 0x30 && b <= 0x3F).Select(b => (byte)(b - 0x30)).ToArray();
                return Enumerable.Range(0, nibbles.Length / 2).Select(i => (byte)(nibbles[2 * i] << 4 | nibbles[2 * i + 1])).ToArray();
            }

            /// <summary>XCMP version-information types asked of an accessory (request 000F + type).</summary>
            public static readonly Dictionary<byte, string> VerInfoAccyDict = new Dictionary<byte, string>
            {
                { 0x00, "SW Version" }, { 0x41, "Product" }, { 0x42, "Serial Number" }
            };

            /// <summary>XCMP version-information types asked of the radio.</summary>
            public static readonly Dictionary<byte, string> VerInfoRadioDict = new Dictionary<byte, string>
            {
                { 0x00, "SW Version" }, { 0x41, "Model" }
            };

            /// <summary>XCMP radio-status conditions asked of the radio (request 000E + condition).</summary>
            public static readonly Dictionary<byte, string> RadioStatusRadioDict = new Dictionary<byte, string>
            {
                { 0x0B, "Serial Number" }, { 0x1A, "Battery Capacity" }
            };

            /// <summary>Accessory product names by the model-number prefix an accessory reports.</summary>
            public static readonly Dictionary<string, string> ProductNamesDict = new Dictionary<string, string>
            {
                { "AC01", "Remote Speaker Microphone" }, { "AC02", "Wireless Earpiece" }, { "AC03", "Tank Audio Device" }
            };
        }
    }
}
