using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows;
using InTheHand.Net;
using InTheHand.Net.Sockets;
using InTheHand.Net.Bluetooth;
using InTheHand.Windows.Forms;
using System.Diagnostics;
using System.Net.Sockets;
using System.IO;
using vallatecUtils;

namespace zaltaVex
{
    public class ZaltaVex
    {
        public Guid SerialPortProfile = new Guid("00001101-0000-1000-8000-00805F9B34FB");   // this is the important GUID you need to look for when trying to send messages to bluetooth serial port device so memorise it :)
        public BluetoothClient Client = null;
		public Stream Writer = null;
		public string currentMessage = String.Empty;
		public byte[] response = null;

		private volatile bool _closing;

		private BluetoothWin32Authentication authCallBack = null;


		public ZaltaVex()
        {
        }

        public void BluetoothConnect(BluetoothAddress btAddr, Action<byte[]> ProcessBluetoothData)
        {
			// connect to remote device
			Client = new BluetoothClient();

			try
			{
				// The handler must stay alive through Connect so a pairing prompt raised during
				// connection reaches Win32AuthCallbackHandler. It is disposed in cleanup.
				authCallBack = new BluetoothWin32Authentication(Win32AuthCallbackHandler);
				Client.Connect(btAddr, SerialPortProfile);       // note the important bit to use the GUID

				// get stream to use this connection
				Stream stream = Client.GetStream();
				Writer = stream;


				// Reset before the reader starts; otherwise a flag left set by an earlier cleanup
				// would hide a real connection loss.
				_closing = false;

				// start a background thread that waits for BT messages and returns response
				System.Threading.ThreadPool.QueueUserWorkItem((o) => ReadBluetoothData(stream, ProcessBluetoothData));
			}
			catch (SocketException ex)
			{
				string bred_status = string.Empty;
				//See: http://msdn.microsoft.com/en-us/library/system.net.sockets.socketerror.aspx
				switch (ex.ErrorCode)
				{
					case 10048: //WSAEADDRINUSE (this error is an alias of ERROR_BUSY)
						bred_status = "The device is already in use.";
						break;
					case 10049: //WSAEADDRNOTAVAIL
						bred_status = "The device is not available.";
						break;
					case 10064: // WSAEHOSTDOWN
						bred_status = "The device is down.";
						break;
					case 10013: // WSAEACCES
						bred_status = "The device access is denied.";
						break;
					case 10060: // WSAETIMEDOUT
						bred_status = "The device has timed out.";
						break;
					default:
						bred_status = "No error code returned.";
						break;
				}
				// For example, error 10060 gives "The device has timed out. (10060) -- ".
				bred_status = bred_status + " (" + ex.ErrorCode.ToString() + ") -- ";

				//Code that doesn't need to and shouldn't localize.
				Debug.WriteLine(MethodBase.GetCurrentMethod().Name + ": Bluetooth connection failed: " + bred_status +": " + ex.Message);
			}
			catch (Exception ex)
			{
				Debug.WriteLine(MethodBase.GetCurrentMethod().Name + ": Bluetooth connection failed: " + ex.Message);
			}
		}

        /// <summary>
        /// Runs on a thread-pool thread, so the callback is invoked off the UI thread. Each call
        /// receives a fresh array sized to the bytes read, for example 17 bytes read gives a
        /// 17-byte array.
        /// </summary>
        private void ReadBluetoothData(object stream, Action<byte[]> ProcessBluetoothDataRef)
        {
			byte[] recv = new byte[1024];
			int rval = 0;
			var s = (Stream)stream;

			try
			{
				while (true)
				{
					try
					{
						// Blocks until data arrives. Cleanup closing the stream or client makes
						// this throw IOException, which ends the loop.
						rval = s.Read(recv, 0, recv.Length);
						if (rval > 0)
						{
							// we have a response

							// put the response in a working array to prevent overwrites
							byte[] response = new byte[rval];
							Array.Copy(recv, 0, response, 0, response.Length);

							ProcessBluetoothDataRef(response);
						}
					}
					catch (IOException)
					{
						// A close started by BTConnectionCleanup is an expected exit, so it leaves
						// without the connection-lost message.
						if (_closing)
						{
							break;
						}

						//A network error occurred
						Debug.WriteLine(MethodBase.GetCurrentMethod().Name + ": The connection has been closed!!!");
						break;
					}

					if (rval == 0) // no response = connection closed
					{
						Debug.WriteLine(MethodBase.GetCurrentMethod().Name + ": The connection has been closed!!!");
						break;
					}
				}

				// cleanup (terminate the BluetoothClient object)
				BTConnectionCleanup();
			}
			catch (Exception ex)
			{
				Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
			}
		}

		// send a message over the Bluetooth connection
		public void SendBluetoothMessage(byte[] message)
        {
			// With no connection the message is only logged, so callers can run without a device.
			if (Writer == null) // Bluetooth not connected

					Debug.WriteLine("TX: " + VallatecUtils.ByteArrayToHexString(message)); // simulate message being sent
			else
			{
				Debug.WriteLine("TX: " + VallatecUtils.ByteArrayToHexString(message));

				// Write and Flush run on the caller's thread and may throw if the link has
				// dropped. Nothing here catches that.
				Writer.Write(message, 0, message.Length);
				Writer.Flush();
			}
		}

		//-------------- Bluetooth connection cleanup--------------

		public void BTConnectionCleanup()
        {
			// Set before disposing so the reader thread treats the resulting IOException as a
			// deliberate close.
			_closing = true;

			if (Client != null)
            {
                Client.Dispose();
                Client = null;
            }

            if (authCallBack != null)
            {
                authCallBack.Dispose();
                authCallBack = null;
            }

			if(Writer != null)
			{
			        Writer.Close();
			        Writer = null;
			}
		}

		//-------------- END Bluetooth connection cleanup--------------

		//-----------BLUETOOTH DEVICE SELECT/AUTHENTICATION-----------


		public BluetoothAddress BluetoothSelect()
		{
			var frm = new SelectBluetoothDeviceDialog();

			if (frm.ShowDialog() == System.Windows.Forms.DialogResult.OK)
			{
				// Returns null when the dialog is cancelled, and callers must check for that
				// before calling BluetoothConnect.
				return frm.SelectedDevice.DeviceAddress;
			}
			else
				return null;
		}


		/// <summary>
		/// Only numeric comparison is handled. Pairing is accepted only when the user clicks Yes,
		/// and any other method is left unconfirmed.
		/// </summary>
		private static void Win32AuthCallbackHandler(object sender, BluetoothWin32AuthenticationEventArgs e)
		{
			if (e.AuthenticationMethod == BluetoothAuthenticationMethod.NumericComparison)
			{
				MessageBoxResult confirm = MessageBox.Show("The device " + e.Device.DeviceName + " [" + VallatecUtils.MacWithColons(e.Device.DeviceAddress.ToString()) + "]  is wanting to pair." + Environment.NewLine + "Confirm the device is displaying this 6-digit number on the screen: " + e.NumberOrPasskeyAsString.Replace(" ", "") + " and click Yes.",
					"Bluetooth", MessageBoxButton.YesNo, MessageBoxImage.Question);
				if (confirm == MessageBoxResult.Yes)
					e.Confirm = true;
			}
		}

        public static List<BluetoothDeviceInfo> DiscoverDevices(bool authenticated, bool remembered, bool unknown, bool discovered_only)
        {
            var cli = new BluetoothClient();
            // Asks for at most 255 devices. The four flags choose which classes of known or newly
            // found devices are returned.
            return cli.DiscoverDevices(255, authenticated, remembered, unknown, discovered_only).ToList();

        }

		public static bool BluetoothIsEnabled()
		{
			try
			{
				// The constructor throws when no Bluetooth radio is on, so a successful
				// construction stands for "enabled". The client is disposed straight away.
				BluetoothClient cli = new BluetoothClient();

				if (cli != null)
				{
					cli.Dispose();
					return true;
				}
			}
			catch (Exception ex) // This exception occurs when Bluetooth is OFF.
			{
				System.Diagnostics.Debug.WriteLine(ex.Message);
			}

			return false;
		}
	}
}
