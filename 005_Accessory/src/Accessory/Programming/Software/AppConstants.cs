/*
 * Central settings and shared data holders for the programming tool: file locations built from the
 * install directory and per-user folders, serial port framing, upgrade timeouts and retry limits,
 * voice-prompt language codes and HID identifiers, followed by plain field-only classes that carry
 * package, product, device, key and status-bar data between other code.
 */
using System;
using System.Collections.Generic;
using System.IO.Ports;

namespace Accessory.Programming.Software
{
	public static class AppConstants
	{
		public const string DEFAULT_THEME = "Default";
		public static string DEFAULT_INSTALL_DIR = AppDomain.CurrentDomain.BaseDirectory;
		public static string APPDATA = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)  + @"\Pritatro Solutions\Accessory Programming Software";
		public static string MYDOCS = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
		public static string DEFAULT_UPGRADE_DIR = APPDATA + @"\upgrade";
		public static string DEFAULT_LOG_DIR = MYDOCS;
		public static string DEFAULT_CONFIG_FILE = DEFAULT_INSTALL_DIR + @"\config\config.lmx";
		public static string DEFAULT_RESOURCE_FILE = DEFAULT_INSTALL_DIR + @"config\resource.lmx";
		/// <summary>
		/// The same App Paths subkey in the native registry view and in the 32-bit view used on
		/// 64-bit Windows, so the executable can be looked up in either place.
		/// </summary>
		public static string[] FLIP_PATHS = new string[]
		{
			@"Software\Microsoft\Windows\CurrentVersion\App Paths\flip.exe",
			@"Software\Wow6432Node\Microsoft\Windows\CurrentVersion\App Paths\flip.exe"
		};

		/*COM port settings*/
		public const int BAUD_RATE = 115200;
		public const int DATA_BITS = 8;
		public const Parity PARITY = Parity.None;
		public const StopBits STOP_BITS = StopBits.One;

		/* upgrade timeout*/
		public const uint CDC_TIMEOUT = 40000;
		public const uint CSR_DFU_TIMEOUT = 20000;
		public const uint DSP_DFU_TIMEOUT = 5000;
		public const int DEVICE_RESET_TIMEOUT = 20000;
		public const uint NXP_KU84_DFU_TIMEOUT = 20000;
		public const uint ATMEL_DFU_TIMEOUT = 20000;
		public const int ATMEL_RESET_TIMEOUT = 15000;
		public const int RETRIEVE_LOG_TIMEOUT = 70000;
		public const int DUMP_PSKEY_TIMEOUT = 10000;
		public const int MERGE_PSKEY_TIMEOUT = 10000;
		public const int CSR_EXIT_TIMEOUT = 10000;
		public const uint QCC3095_DFU_TIMEOUT = 20000;

		/*retry*/
		public const int MAX_UPGRADE_RETRIES = 5;
		public const int MAX_DFU_RETRIES = 5;
		public const int MAX_RESPONSE_TIME = 5000;/*Maximum time to give device to resposnd in ms*/

		//VP Languages dictionary <Key,value> = <langcode, language>
		public static Dictionary<string, string> VP_LANGUAGES_DICT = new Dictionary<string, string>()
		{
			{"0001", "English"},
			{"0002", "French Canadian"},
			{"0003", "Spanish"},
			{"0004", "French"},
			{"0005", "Latin American Spanish"},
			{"0006", "Brazilian Portuguese"},
			{"0007", "Italian"},
			{"0008", "German"},
			{"0009", "Portuguese"},
			{"000A", "Russian"},
			{"000B", "Dutch"},
			{"000C", "Mandarin Chinese"},
			{"000D", "Korean"}
		};

		//HID constants
		public const ushort EP900E_HID_VID = 0xCAD;
		/// <summary>
		/// Both HID devices share one vendor ID and usage value and are told apart only by product
		/// ID.
		/// </summary>
		public const ushort EP900E_HID_PID = 0x1510;
		public const ushort EP900E_HID_USAGE = 0x00;

		public const ushort EP910E_HID_VID = 0xCAD;
		public const ushort EP910E_HID_PID = 0x1511;
		public const ushort EP910E_HID_USAGE = 0x00;
	}

	public class PackageInfo
	{
		public string upakName;
		public int product;
		public string version;
		/// <summary>
		/// One package can hold several Atmel images, each with its own file checksum and list of
		/// firmware checksums.
		/// </summary>
		public AtmelInfo[] atmelInfo;
		public string csrFWName;
		public string csrChecksum;
		public string dspFWName;
		public string dspChecksum;
		public string nxpku84FWName;
		public string nxpku84Checksum;
		public string qcc3095FWName;
		public string qcc3095Checksum;
	}

	public class AtmelInfo
	{
		public string atmelFWName;
		public string atmelFileChecksum;
		/// <summary>
		/// Created with the object, so the list is empty rather than null until checksums are
		/// added.
		/// </summary>
		public List<string> atmelFWChecksum = new List<string>();
	}

	public class ProductInfo
	{
		public string productName;
		/// <summary>
		/// Every component flag starts false and every time starts at 0, while memSize, leds,
		/// csCommand and cpComponents stay null until they are set.
		/// </summary>
		public bool atmel = false;
		public bool atmelManualReset = false;
		public bool atmelExtTool = false;
		public int atmelUpgradeTime = 0;
		public bool csr = false;
		public bool csrManualReset = false;
		public int csrUpgradeTime = 0;
		public bool dsp = false;
		public int dspUpgradeTime = 0;
		public bool nxpku84 = false;
		public int nxpku84UpgradeTime = 0;
		public bool qcc3095 = false;
		public int qcc3095UpgradeTime = 0;
		public string memSize;
		public int logSize = 0;
		public bool multipleVersions = false;
		public bool voicePrompts = false;
		public bool hwRev = false;
		public bool upgrade = false;
		public bool retrieveLog = false;
		public bool configuration = false;
		public bool audio = false;
		public string[] leds;
		public bool sendFactoryTest = false;
		public string csCommand;
		public byte acmpVer = 0;
		public string[] cpComponents;
		
	}

	public class APSInfo
	{
		/// <summary>
		/// Starts at 255, the largest byte value, rather than 0.
		/// </summary>
		public byte product = 255;
		public bool cpRead = false;
		public bool cpWrite = false;
	}

	public class PSKey
	{
		public string key;
		public string value;
	}

	public class StatusBarProperties
	{
		public System.Windows.Media.SolidColorBrush color;
		public string text;
	}
}
