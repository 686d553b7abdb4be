/*
 * Builds the main window of the accessory programming tool. Construction checks the required DLLs,
 * reads an encrypted product configuration into the static configInfo table and sizes the
 * per-product tables from its MAX_PRODUCTS value. It then stops if another instance is already
 * running; otherwise it wires background workers, context menus, codeplug fields, the
 * configuration help popup and the device tree. The configuration file and each upgrade package's
 * .lmx manifest follow the same steps: load as XmlDocument, pass to Decrypt with a Rijndael key
 * and IV derived from one password and salt, write to a temporary XML file, and walk with a
 * forward-only XmlTextReader. SearchUpgradePackages fills the static upakList, indexed by product
 * id, with packages whose required firmware images exist and match their recorded MD5 checksums,
 * judged by the product flags LoadConfig stored. LoadConfig must therefore run first, since both
 * those flags and the size of upakList come from it.
 */
using System;
using System.IO;
using System.IO.Ports;
using System.Runtime.CompilerServices;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using InTheHand.Net.Sockets;
using System.ComponentModel;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Input;
using System.Windows.Documents;
using System.Windows.Interop;
using System.Windows.Threading;
using System.Xml;
using System.Xml.XPath;
using System.Diagnostics;
using System.Data;
using FZapIICommonLibrary;
using accycp;
using accyUtils;
using apsUtils;

namespace Accessory.Programming.Software
{
    public partial class Main : Window
    {
        
        #region Variables
        /// <summary>
        /// Per-product settings from the Products worksheet, indexed by the product id read from
        /// column 2 of each row. LoadConfig allocates it with MAX_PRODUCTS entries, and it is
        /// shared statically with SearchUpgradePackages, which reads the component flags from it.
        /// </summary>
        public static ProductInfo[] configInfo;
        private RootNode rootNode = new RootNode();

        /// <summary>
        /// Accepted upgrade packages grouped by product id. The constructor sizes it to
        /// MAX_PRODUCTS, and each slot stays null until SearchUpgradePackages accepts a package for
        /// that product.
        /// </summary>
        public static List<PackageInfo>[] upakList;

        private MenuItem miUpgradeAll;
        private MenuItem miUpgrade;
        private MenuItem miRetrieveLog;
        private MenuItem miIdentify;
        private MenuItem miInformation;
        private MenuItem miConfiguration;
        private MenuItem miAudio;

        /// <summary>
        /// The single group node that the constructor adds to ConfigList. The collection holds this
        /// same instance, so items later placed under configNode show up in the bound list without
        /// being added again.
        /// </summary>
        private GroupNode configNode = new GroupNode();

        private Dictionary<string, PSKey> pskeyDict = new Dictionary<string, PSKey>();

        /// <summary>
        /// The setter raises no change notification, so bindings do not see a replaced collection.
        /// Adding to or removing from the existing ObservableCollection is seen, because it raises
        /// CollectionChanged.
        /// </summary>
        public ObservableCollection<RootNode> DeviceTypeList
        {
            get { return _DeviceTypeList; }
            set { _DeviceTypeList = value; }
        }

        /// <summary>
        /// Same pattern as DeviceTypeList: only changes inside the current collection reach
        /// bindings, not a new collection assigned here.
        /// </summary>
        public ObservableCollection<GroupNode> ConfigList
        {
            get { return _ConfigList; }
            set { _ConfigList = value; }
        }

        /// <summary>
        /// Number of product slots. It stays 0 until LoadConfig reads the MAX_PRODUCTS row, and it
        /// then sizes configInfo, upakList and codeplug.cpItemsCount; valid product ids run from 0
        /// to MAX_PRODUCTS - 1.
        /// </summary>
        private int MAX_PRODUCTS = 0;
        private byte ALL_PRODUCTS = (byte)254;

        private int deviceNum = 1;

        /// <summary>
        /// The popup and its text block are built once by CreateConfigHelpPopup. The text block is
        /// kept as a field, so the help text can be changed without rebuilding the popup.
        /// </summary>
        private Popup configHelpPopup = new Popup();
        private TextBlock configHelpText = new TextBlock();

        public byte rt_model = 255;
        public byte channel_knob_support = 0;

        private byte[] deviceInfo = null;

        private int sbCounter = 0;
        private bool statusBarTimerStop = false;

        private List<BluetoothDeviceInfo> btDeviceList = new List<BluetoothDeviceInfo>();
        #endregion Variables



        #region Initialization

        /// <summary>
        /// Order matters here. Required DLLs and the configuration are checked first, MAX_PRODUCTS
        /// from LoadConfig then sizes upakList and the codeplug counts, and only a first instance
        /// goes on to build the UI.
        /// </summary>
        public Main()
        {
            // An exception at any step below is caught at the end, written to the debug output
            // with its stack trace and shown in a message box; the steps after the failing one are
            // not run.
            try
            {
                //First ensure miscellaneous files are present
                LoadFZapdll();


                //Load the configuration file
                if (!LoadConfig())
                {
                    // LoadConfig returns false both when the file is missing and after showing its
                    // own error box, so a parse failure shows that error followed by this message.
                    CustomMessageBox.Show(MainHandler.WPFHandler, "Unable to load configuration file!!!  Application will be aborted.", "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                    Application.Current.Shutdown();
                }
                // Sized from MAX_PRODUCTS, which LoadConfig has just set. Slots start null and are
                // filled lazily by SearchUpgradePackages; without a MAX_PRODUCTS row the array is
                // empty.
                upakList = new List<PackageInfo>[MAX_PRODUCTS];

                //Detect another instance already running. Close new one and display first one.
                Process curProc = Process.GetCurrentProcess();

                // Any other process with the same name counts as a running instance. With one copy
                // already open the lookup returns 2 entries, so this copy hands focus to it and
                // quits.
                if (Process.GetProcessesByName(curProc.ProcessName).Length > 1)
                {
                    foreach (Process p in Process.GetProcessesByName(curProc.ProcessName))
                    {
                        // This process itself is skipped so that the window brought forward
                        // belongs to the earlier instance; the loop stops at the first other
                        // match.
                        if (p.Id != curProc.Id)
                        {
                            var hWnd = p.MainWindowHandle;
                            // AccyUtils is asked to show the other instance's main window and
                            // bring it to the foreground before this copy exits.
                            AccyUtils.ShowWindowAsync(p.MainWindowHandle, 9);
                            AccyUtils.SetForegroundWindow(p.MainWindowHandle);
                            break;
                        }
                    }
                    // The return ends construction, so a second instance never touches the
                    // registry, never calls InitializeComponent and never builds its tree.
                    Application.Current.Shutdown();
                    return;
                }


                //Need to make sure MSC is used when other drivers install.
                AccyUtils.SetDriverSearchingOrderInRegistry();


                //Initialize WPF modules
                InitializeComponent();

                // Each worker gets its handlers exactly once here; attaching them again elsewhere
                // would run each handler twice per event. In this constructor only the tree update
                // and the two device workers get DoWork handlers, while the rest get completion
                // handlers alone.
                updateTreeviewWorker.DoWork += new DoWorkEventHandler(updateTreeView_DoWork);
                updateTreeviewWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(updateTreeView_RunWorkerCompleted);
                // A BackgroundWorker with no DoWork handler still raises RunWorkerCompleted after
                // RunWorkerAsync. When started from the UI thread, these workers therefore just
                // run their completion handlers back on that thread.
                disableControlsWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(disableControls_RunWorkerCompleted);
                enableControlsWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(enableControls_RunWorkerCompleted);
                enableCloseWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(enableClose_RunWorkerCompleted);
                closeWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(close_RunWorkerCompleted);
                deviceIdentifyWorker.DoWork += new DoWorkEventHandler(deviceIdentifyWorker_DoWork);
                deviceInformationWorker.DoWork += new DoWorkEventHandler(deviceInformationWorker_DoWork);
                
                CreateContextMenuItems();
            

                //Create codeplug stuff          
                codeplug.cpItemsCount = new byte[MAX_PRODUCTS];
                // cpItemsCount gets one byte per product just before CreateCodeplugFields runs, so
                // this pair depends on LoadConfig having already set MAX_PRODUCTS.
                CreateCodeplugFields();
                ConfigList.Add(configNode);

                //Create help popup box for config items
                CreateConfigHelpPopup();

                //Populate treeview            
                MainUiThread = this;
                // MainUiThread is assigned just before, so it already holds this window when the
                // tree update begins.
                UpdateTreeView();               
                
            }
            catch (Exception ex)
            {
                #pragma warning disable
                // The debug output gets the message and the stack trace; the user sees only the
                // message with the fixed error number.
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                // Invoke is synchronous, so the constructor waits until the delegate, and with it
                // the message box call, has returned. Background priority lets pending
                // higher-priority dispatcher work run first.
                Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error " + 1015.ToString() + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                }));
                #pragma warning restore
            }
        }
            
        /// <summary>
        /// Builds the popup once: a rounded border with a vertical gradient, holding the shared
        /// configHelpText, placed at the mouse pointer when opened. Nothing here opens it, so
        /// IsOpen keeps its default of false.
        /// </summary>
        private void CreateConfigHelpPopup()
        {
            // Failures are reported the same way as in the constructor; the popup then lacks
            // whichever settings came after the failing step.
            try
            {
                //Create border
                Border helpBorder = new Border();
                // A radius of 10 device-independent units rounds all four corners.
                // AllowsTransparency, set below, lets the area outside the curves show through
                // instead of a square backing.
                helpBorder.CornerRadius = new CornerRadius(10);

                //Create gradient on border
                LinearGradientBrush helpGB = new LinearGradientBrush();
                // The start and end points are relative to the border's bounds, so the blend runs
                // straight down and finishes halfway. At 0.25 of the height the colour is midway
                // between the two stops, and the lower half is filled with the end colour because
                // the default spread method pads.
                helpGB.StartPoint = new Point(0, 0);
                helpGB.EndPoint = new Point(0, 0.5);

                // A capacity of 2 matches the two stops added below; the collection would still
                // grow if more were added.
                GradientStopCollection gsc = new GradientStopCollection(2);
                GradientStop startStop = new GradientStop();
                // ColorConverter.ConvertFromString returns object, hence the cast. Both strings
                // are ARGB hex with an alpha of FF, so both stops are fully opaque.
                startStop.Color = (Color)ColorConverter.ConvertFromString("#FF66CCFF");
                startStop.Offset = 0;

                GradientStop endStop = new GradientStop();
                endStop.Color = (Color)ColorConverter.ConvertFromString("#FFCCFFFF");
                endStop.Offset = 1;

                gsc.Add(startStop);
                gsc.Add(endStop);
                helpGB.GradientStops = gsc;

                // The gradient goes on the border rather than the popup, so the rounded corners
                // clip it.
                helpBorder.Background = helpGB;

                //Create text element
                configHelpText.TextWrapping = TextWrapping.Wrap;
                // Text styling is set once here, with a 10-unit margin between the text and each
                // border edge and centred alignment inside the border.
                configHelpText.FontSize = 11;
                configHelpText.FontWeight = FontWeights.Bold;
                configHelpText.Margin = new Thickness(10, 10, 10, 10);
                configHelpText.HorizontalAlignment = HorizontalAlignment.Center;
                configHelpText.VerticalAlignment = VerticalAlignment.Center;
                configHelpText.FontFamily = new FontFamily("Arial");

                //Assign text to border
                helpBorder.Child = configHelpText;

                //Set popup properties
                configHelpPopup.Placement = System.Windows.Controls.Primitives.PlacementMode.MousePoint;
                // MousePoint placement with zero offsets positions the popup at the mouse pointer
                // at the moment it opens. The Scroll animation plays only because
                // AllowsTransparency is true; WPF skips popup animations otherwise.
                configHelpPopup.PopupAnimation = System.Windows.Controls.Primitives.PopupAnimation.Scroll;
                configHelpPopup.AllowsTransparency = true;
                configHelpPopup.HorizontalOffset = 0;
                configHelpPopup.VerticalOffset = 0;

                //Assign border element to popup
                configHelpPopup.Child = helpBorder;
            }
            catch (Exception ex)
            {
                #pragma warning disable
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error " + 1015 + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                }));
                #pragma warning restore
            }
        }

        #endregion Initialization



        #region Public Methods

        /// <summary>
        /// Returns false when the file is missing or any step throws, and true once parsing reaches
        /// the end of the document. Besides MAX_PRODUCTS and configInfo it fills supDevicesDict,
        /// mapping each supported-device string from column 4 to its product id.
        /// </summary>
        private Boolean LoadConfig()
        {
            try
            {
                // A missing file returns false without a message, leaving the caller to report it.
                if (!File.Exists(AppConstants.DEFAULT_CONFIG_FILE))
                {
                    return false;
                }

                // Load config.xml
                XmlDocument config = new XmlDocument();
                // Whitespace is preserved so the document keeps its original text nodes through
                // Decrypt and Save; the reader below discards them anyway.
                config.PreserveWhitespace = true;
                config.Load(AppConstants.DEFAULT_CONFIG_FILE);

                // Decrypt config.xml
                RijndaelManaged crypto              = new RijndaelManaged();
                // Password and salt are encoded as UTF-8. The same pair appears in
                // SearchUpgradePackages, so the configuration and the .lmx manifests are decrypted
                // with identical key material.
                byte[] pass                         = Encoding.UTF8.GetBytes("<config-password>");
                byte[] salt                         = Encoding.UTF8.GetBytes("<config-salt>");
                PasswordDeriveBytes passwordBytes   = new PasswordDeriveBytes(pass, salt);
                // PasswordDeriveBytes hands out successive bytes of one stream. Drawing the IV
                // first takes the first 16 bytes (default 128-bit block), and the key then takes
                // the next 32 bytes (default 256-bit key); swapping the two calls would change
                // both values.
                crypto.IV                           = passwordBytes.GetBytes(crypto.BlockSize / 8);
                crypto.Key                          = passwordBytes.GetBytes(crypto.KeySize / 8);

                // Decrypt receives the whole loaded document and the configured algorithm;
                // everything below parses only what it leaves in config.
                Decrypt(config, crypto);

                //Save the results 
                string tempXMLFile = Path.GetTempPath() + "config_temp.xml";
                // Saving to the temp folder lets XmlTextReader stream the decrypted content; the
                // file is deleted once parsing ends.
                config.Save(tempXMLFile);

                //Now parse the XML
                XmlTextReader xmlReader = null;
                xmlReader = new XmlTextReader(tempXMLFile);
                // Whitespace nodes are dropped so Read lands only on elements and text. The Data
                // handling below relies on this when it reads once to reach the cell text.
                xmlReader.WhitespaceHandling = WhitespaceHandling.None;
                // A null resolver stops the reader from fetching any external DTD or entity.
                xmlReader.XmlResolver = null;

                // token holds column 1 of the current row, field holds the column about to be
                // read, and productId holds the id from column 2. productId is not reset between
                // rows, so a row with no column-2 value writes its later columns into the previous
                // row's product.
                string token = "";
                int field = 0;
                byte productId = 0;

                // Only Worksheet elements named Products are processed; every other node falls
                // through the switch untouched.
                while (xmlReader.Read())
                {
                   switch (xmlReader.NodeType)
                   {
                        case XmlNodeType.Element:
                            if (xmlReader.Name == "Worksheet")
                            {
                                // GetAttribute matches the qualified name ss:Name exactly as
                                // written, prefix included.
                                if (xmlReader.GetAttribute("ss:Name") == "Products")
                                {
                                    //skip the worksheet header
                                    while (xmlReader.Read())
                                    {
                                        // Everything up to the first closing Row is treated as the
                                        // header row and skipped, so its column titles never reach
                                        // the field parser.
                                        if (xmlReader.NodeType == XmlNodeType.EndElement)
                                        {
                                            if (xmlReader.Name == "Row")
                                            {
                                                break;
                                            }
                                        }
                                    };

                                    //Time to read the real data
                                    while (xmlReader.Read())
                                    {
                                        //Done with this block;
                                        if (xmlReader.NodeType == XmlNodeType.EndElement)
                                        {
                                            // The closing Worksheet ends this inner loop. The
                                            // outer loop then keeps reading, and a later worksheet
                                            // is ignored unless it is also named Products.
                                            if (xmlReader.Name == "Worksheet")
                                            {
                                                break;
                                            }
                                        }

                                        //Body of data
                                        if (xmlReader.NodeType == XmlNodeType.Element)
                                        {
                                            if (xmlReader.Name == "Row")
                                            {
                                                // Each new row restarts column counting at 1.
                                                field = 1;
                                            }
                                        }

                                        if (xmlReader.NodeType == XmlNodeType.Element)
                                        {
                                            if (xmlReader.Name == "Cell")
                                            {
                                                // ss:Index gives the 1-based column of a cell that
                                                // follows skipped cells, and setting field from it
                                                // keeps later cells in their own columns. For
                                                // example, a row whose second cell carries
                                                // ss:Index="4" jumps from column 2 to column 4, so
                                                // that value is read as the supported-device list.
                                                if (xmlReader.GetAttribute("ss:Index") != null)
                                                {
                                                    field = Convert.ToInt16(xmlReader.GetAttribute("ss:Index"));
                                                }
                                            }
                                        }

                                        // Search token
                                        if (xmlReader.NodeType == XmlNodeType.Element)
                                        {
                                            if (xmlReader.Name == "Data")
                                            {
                                                // One extra Read moves from the Data element to its
                                                // text node. Because the increment sits inside the
                                                // text check, a Data element with no text leaves
                                                // field unchanged, and later cells in that row would
                                                // be read one column early unless they carry
                                                // ss:Index.
                                                xmlReader.Read();
                                                if (xmlReader.NodeType == XmlNodeType.Text)
                                                {
                                                    if (xmlReader.HasValue)
                                                    {
                                                        if (field == 1)
                                                        {
                                                            // Column 1 is the row's key: either the literal
                                                            // MAX_PRODUCTS or a product name.
                                                            token = xmlReader.Value.Trim();
                                                        }
                                                        else if (field == 2)
                                                        {
                                                            // The MAX_PRODUCTS row has to come before any
                                                            // product row, because configInfo is allocated here
                                                            // and product rows index into it. Its value also
                                                            // bounds the valid ids; for example, 12 allows ids 0
                                                            // to 11.
                                                            if (token == "MAX_PRODUCTS")
                                                            {
                                                                MAX_PRODUCTS = int.Parse(xmlReader.Value, System.Globalization.NumberStyles.Integer);
                                                                configInfo = new ProductInfo[MAX_PRODUCTS];
                                                                for (int i = 0; i < MAX_PRODUCTS; i++)
                                                                {
                                                                    // Each slot gets a fresh ProductInfo, so a product
                                                                    // that is never listed keeps that object's initial
                                                                    // values rather than null.
                                                                    configInfo[i] = new ProductInfo();
                                                                }
                                                            }
                                                            else
                                                            {
                                                                // Column 2 of a product row is its id, parsed as a
                                                                // byte (0 to 255). The name from column 1 is stored
                                                                // under that id, and the id stays current for the
                                                                // remaining columns of the row.
                                                                productId = byte.Parse(xmlReader.Value, System.Globalization.NumberStyles.Integer);
                                                                configInfo[productId].productName = token;
                                                            }
                                                        }
                                                        else if (field == 3)
                                                        {
                                                            // The memory size is kept as the raw cell text,
                                                            // without parsing or trimming.
                                                            configInfo[productId].memSize = xmlReader.Value;
                                                        }
                                                        else if (field == 4)
                                                        {
                                                            string[] temp;

                                                            // Column 4 lists supported-device strings separated
                                                            // by semicolons, and each is mapped to this product
                                                            // id. A string already mapped keeps its first
                                                            // product, so if "A;B" comes before "B;C" in a later
                                                            // row, B stays with the earlier product.
                                                            temp = xmlReader.Value.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                                                            
                                                            foreach (string t in temp)
                                                            {
                                                                if (!supDevicesDict.ContainsKey(t))
                                                                {
                                                                    supDevicesDict.Add(t, productId);
                                                                }
                                                            }
                                                        }
                                                        else if (field == 5)
                                                        {
                                                            string[] temp;

                                                            // Column 5 is Atmel support. "N" alone disables it;
                                                            // otherwise the parts are enable, manual reset,
                                                            // external tool and upgrade time, so "Y;N;Y;120"
                                                            // gives atmel true, manual reset false, external
                                                            // tool true and a time of 120. Any first part other
                                                            // than "N" enables it, and empty parts are dropped
                                                            // before indexing.
                                                            temp = xmlReader.Value.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

                                                            if (temp[0] == "N")
                                                            {
                                                                configInfo[productId].atmel = false;
                                                            }
                                                            else
                                                            {                                                                
                                                                configInfo[productId].atmel = true;

                                                                if (temp[1] == "Y")
                                                                {
                                                                    configInfo[productId].atmelManualReset = true;
                                                                }
                                                                else
                                                                {
                                                                    configInfo[productId].atmelManualReset = false;
                                                                }

                                                                if (temp[2] == "Y")
                                                                {
                                                                    configInfo[productId].atmelExtTool = true;
                                                                }
                                                                else
                                                                {
                                                                    configInfo[productId].atmelExtTool = false;
                                                                }

                                                                configInfo[productId].atmelUpgradeTime = int.Parse(temp[3]);
                                                            }
                                                        }
                                                        else if (field == 6)
                                                        {
                                                            string[] temp;

                                                            // Column 6 is CSR support in the form enable;manual
                                                            // reset;upgrade time. "Y;Y;90" sets csr and
                                                            // csrManualReset and stores a time of 90; only "N"
                                                            // in the first part disables it.
                                                            temp = xmlReader.Value.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

                                                            if (temp[0] == "N")
                                                            {
                                                                configInfo[productId].csr = false;
                                                            }
                                                            else
                                                            {
                                                                configInfo[productId].csr = true;
                                                                
                                                                if (temp[1] == "Y")
                                                                {
                                                                    configInfo[productId].csrManualReset = true;
                                                                }
                                                                else
                                                                {
                                                                    configInfo[productId].csrManualReset = false;
                                                                }
                                                                configInfo[productId].csrUpgradeTime = int.Parse(temp[2]);
                                                            }
                                                        }
                                                        else if (field == 7)
                                                        {
                                                            string[] temp;

                                                            // Column 7 is DSP support. "N" disables it, and
                                                            // anything else enables it with the time from the
                                                            // second part, so "Y;60" stores 60.
                                                            temp = xmlReader.Value.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

                                                            if (temp[0] == "N")
                                                            {
                                                                configInfo[productId].dsp = false;
                                                            }
                                                            else
                                                            {
                                                                configInfo[productId].dsp = true;

                                                                configInfo[productId].dspUpgradeTime = int.Parse(temp[1]);
                                                            }
                                                        }
                                                        else if (field == 8)
                                                        {
                                                            string[] temp;

                                                            // Unlike columns 5 to 7, columns 8 and 9 enable only
                                                            // on an exact "Y"; any other first part, lowercase
                                                            // "y" included, disables NXP support. "Y;45" enables
                                                            // it and stores 45 as its upgrade time.
                                                            temp = xmlReader.Value.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

                                                            if (temp[0] == "Y")
                                                            {
                                                                configInfo[productId].nxpku84 = true;

                                                                configInfo[productId].nxpku84UpgradeTime = int.Parse(temp[1]);
                                                            }
                                                            else
                                                            {
                                                                configInfo[productId].nxpku84 = false;
                                                            }
                                                        }
                                                        else if (field == 9)
                                                        {
                                                            string[] temp;

                                                            // The QCC3095 image follows the same rule: "Y;30"
                                                            // enables it with a time of 30, and anything else
                                                            // disables it.
                                                            temp = xmlReader.Value.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);

                                                            if (temp[0] == "Y")
                                                            {
                                                                configInfo[productId].qcc3095 = true;
                                                                
                                                                configInfo[productId].qcc3095UpgradeTime = int.Parse(temp[1]);
                                                            }
                                                            else
                                                            {
                                                                configInfo[productId].qcc3095 = false;
                                                            }
                                                        }
                                                        else if (field == 10)
                                                        {
                                                            // Yes/no columns are trimmed and upper-cased first,
                                                            // so " y " counts as yes, while any other text,
                                                            // "YES" included, counts as no.
                                                            if (xmlReader.Value.Trim().ToUpper() == "Y")
                                                            {
                                                                configInfo[productId].sendFactoryTest = true;
                                                            }
                                                            else
                                                            {
                                                                configInfo[productId].sendFactoryTest = false;
                                                            }
                                                        }
                                                        else if (field == 11)
                                                        {
                                                            // LED names are stored as the split array, with
                                                            // empty entries removed.
                                                            configInfo[productId].leds = xmlReader.Value.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                                                        }
                                                        else if (field == 12)
                                                        {
                                                            // The log size must fit a short (-32768 to 32767); a
                                                            // non-numeric or larger value throws, and the whole
                                                            // load then returns false.
                                                            configInfo[productId].logSize = short.Parse(xmlReader.Value, System.Globalization.NumberStyles.Integer);
                                                        }
                                                        else if (field == 13)
                                                        {
                                                            if (xmlReader.Value.Trim().ToUpper() == "Y")
                                                            {
                                                                configInfo[productId].multipleVersions = true;
                                                            }
                                                            else
                                                            {
                                                                configInfo[productId].multipleVersions = false;
                                                            }
                                                        }
                                                        else if (field == 14)
                                                        {
                                                            if (xmlReader.Value.Trim().ToUpper() == "Y")
                                                            {
                                                                configInfo[productId].voicePrompts = true;
                                                            }
                                                            else
                                                            {
                                                                configInfo[productId].voicePrompts = false;
                                                            }
                                                        }
                                                        else if (field == 15)
                                                        {
                                                            if (xmlReader.Value.Trim().ToUpper() == "Y")
                                                            {
                                                                configInfo[productId].upgrade = true;
                                                            }
                                                            else
                                                            {
                                                                configInfo[productId].upgrade = false;
                                                            }
                                                        }
                                                        else if (field == 16)
                                                        {
                                                            if (xmlReader.Value.Trim().ToUpper() == "Y")
                                                            {
                                                                configInfo[productId].retrieveLog = true;
                                                            }
                                                            else
                                                            {
                                                                configInfo[productId].retrieveLog = false;
                                                            }
                                                        }
                                                        else if (field == 17)
                                                        {
                                                            if (xmlReader.Value.Trim().ToUpper() == "Y")
                                                            {
                                                                configInfo[productId].configuration = true;
                                                            }
                                                            else
                                                            {
                                                                configInfo[productId].configuration = false;
                                                            }
                                                        }
                                                        else if (field == 18)
                                                        {
                                                            if (xmlReader.Value.Trim().ToUpper() == "Y")
                                                            {
                                                                configInfo[productId].audio = true;
                                                            }
                                                            else
                                                            {
                                                                configInfo[productId].audio = false;
                                                            }
                                                        }
                                                        else if (field == 19)
                                                        {
                                                            // The command text is stored as read, without
                                                            // trimming.
                                                            configInfo[productId].csCommand = xmlReader.Value;
                                                        }
                                                        else if (field == 20)
                                                        {
                                                            // Codeplug component names, separated by semicolons,
                                                            // with empty entries removed.
                                                            configInfo[productId].cpComponents = xmlReader.Value.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                                                        }
                                                        else if (field == 21)
                                                        {
                                                            if (xmlReader.Value.Trim().ToUpper() == "Y")
                                                            {
                                                                configInfo[productId].hwRev = true;
                                                            }
                                                            else
                                                            {
                                                                configInfo[productId].hwRev = false;
                                                            }
                                                        }
                                                        else if (field == 22)
                                                        {
                                                            // Any non-zero byte becomes 1, so "0" gives 0 while
                                                            // "2" or "255" give 1. A value that does not parse
                                                            // as a byte throws and fails the load.
                                                            if (byte.Parse(xmlReader.Value.Trim()) == 0)
                                                            {
                                                                configInfo[productId].acmpVer = 0;
                                                            }
                                                            else
                                                            {
                                                                configInfo[productId].acmpVer = 1;
                                                            }

                                                        }
                                                        // Advancing after every text cell means consecutive
                                                        // cells without ss:Index fill columns 1, 2, 3 and so
                                                        // on.
                                                        field++;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            // Every element ends up here, including the Products worksheet after
                            // its inner loops have consumed it; the remaining cases only name node
                            // types that are ignored.
                            break;
                        case XmlNodeType.Text:
                            break;
                        case XmlNodeType.Comment:
                            break;
                        case XmlNodeType.EndElement:
                            break;
                   }
                }
             
                //Close resources
                xmlReader.Close();
                // The temporary copy is deleted after the reader is closed, since an open reader
                // holds the file.
                File.Delete(tempXMLFile);

                return true;
            }
            catch (Exception ex)
            {
                #pragma warning disable
                // Any parse or format error is reported here and turns into a false return, so the
                // constructor then shows its own abort message as well.
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                Dispatcher.Invoke(DispatcherPriority.Background, new Action(() =>
                {
                    CustomMessageBox.Show("Error " + 1015 + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                }));
                #pragma warning restore
                return false;
            }
        }


        /// <summary>
        /// Checks four library files in the install directory. Each missing file produces its own
        /// message and shutdown request, so with two files missing the user sees two messages.
        /// </summary>
        private void LoadFZapdll()
        {
            string[] filename = { AppConstants.DEFAULT_INSTALL_DIR + "\\FZapIICommonLibrary.dll",
                                  AppConstants.DEFAULT_INSTALL_DIR + "\\MainProcessor.dll",
                                  AppConstants.DEFAULT_INSTALL_DIR + "\\ICSharpCode.SharpZipLib.dll",
                                  AppConstants.DEFAULT_INSTALL_DIR + "\\SCPW32.dll"
                                };

            for (int i = 0; i < filename.Length; i++)
            {
                if (!File.Exists(filename[i]))
                {
                    CustomMessageBox.Show(MainHandler.WPFHandler, "File: " + filename[i] + " does not exist. Please reinstall the application and try again.", "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                    Application.Current.Shutdown();
                }
            }
        }

        /// <summary>
        /// Rebuilds upakList from the upgrade directory. Each subfolder is one candidate package,
        /// read from the .lmx manifest named after the folder, decrypted as in LoadConfig, parsed,
        /// checked against its product's flags in configInfo, and added under its product id.
        /// upakList and configInfo must already be set up; an exception stops the scan and keeps
        /// the packages accepted so far.
        /// </summary>
        public static void SearchUpgradePackages()
        {
            try
            {
                string path;

                // Existing lists are emptied rather than replaced, so repeated calls give fresh
                // results while code already holding a list keeps the same object.
                for (int i = 0; i < upakList.Length; i++)
                {
                    if (upakList[i] != null)
                    {
                        upakList[i].Clear();
                    }
                }

                // A missing upgrade directory leaves every list empty.
                if (Directory.Exists(AppConstants.DEFAULT_UPGRADE_DIR))
                {
                    DirectoryInfo di = new DirectoryInfo(AppConstants.DEFAULT_UPGRADE_DIR);
                    DirectoryInfo[] folders;


                    folders = di.GetDirectories();
                    foreach (DirectoryInfo d in folders)
                    {
                        // For a folder named Pkg1, the manifest must be Pkg1\Pkg1.lmx under the
                        // upgrade directory; folders without it are skipped.
                        path = AppConstants.DEFAULT_UPGRADE_DIR + "\\" + d.Name + "\\" + d.Name + ".lmx";
                        if (File.Exists(path))
                        {
                            // Load lmx
                            XmlDocument upgrade = new XmlDocument();
                            upgrade.PreserveWhitespace = true;
                            upgrade.Load(path);

                            // Decrypt lmx
                            RijndaelManaged crypto = new RijndaelManaged();
                            // Same password, salt and IV-then-key order as LoadConfig, so the
                            // derived values match.
                            byte[] pass = Encoding.UTF8.GetBytes("<config-password>");
                            byte[] salt = Encoding.UTF8.GetBytes("<config-salt>");
                            PasswordDeriveBytes passwordBytes = new PasswordDeriveBytes(pass, salt);
                            crypto.IV = passwordBytes.GetBytes(crypto.BlockSize / 8);
                            crypto.Key = passwordBytes.GetBytes(crypto.KeySize / 8);

                            Decrypt(upgrade, crypto);

                            //Save the results 
                            string tempXMLFile = Path.GetTempPath() + "upak_temp.xml";
                            // Every manifest reuses the same temporary file name, and each copy is
                            // deleted after its own parse.
                            upgrade.Save(tempXMLFile);

                            //Now parse the XML
                            XmlTextReader xmlReader = null;
                            xmlReader = new XmlTextReader(tempXMLFile);
                            xmlReader.WhitespaceHandling = WhitespaceHandling.None;
                            xmlReader.XmlResolver = null;

                            // p is created when UpgradePackage is seen. atmelIndex counts File
                            // entries within this manifest and starts at 0 again for every folder.
                            PackageInfo p = null;
                            int atmelIndex = 0;

                            while (xmlReader.Read())
                            {
                                switch (xmlReader.NodeType)
                                {
                                    case XmlNodeType.Element:
                                        if (xmlReader.Name == "UpgradePackage")
                                        {
                                            p = new PackageInfo();
                                            // The folder name becomes the package name, and the
                                            // firmware paths checked below are built from it.
                                            p.upakName = d.Name;
                                        }
                                        else if (xmlReader.Name == "Product")
                                        {
                                            xmlReader.Read();
                                            if (xmlReader.NodeType == XmlNodeType.Text)
                                            {
                                                // The product id indexes configInfo and upakList, so
                                                // it has to be below MAX_PRODUCTS.
                                                p.product = Convert.ToInt16(xmlReader.Value);
                                            }
                                        }
                                        else if (xmlReader.Name == "Version")
                                        {
                                            xmlReader.Read();
                                            if (xmlReader.NodeType == XmlNodeType.Text)
                                            {
                                                p.version = xmlReader.Value.Trim();
                                            }
                                        }
                                        else if (xmlReader.Name == "Atmel")
                                        {
                                            // With a Count attribute the array is only sized here,
                                            // and its entries come from the File elements that
                                            // follow. Without Count, the Atmel element's own
                                            // Checksum and text describe a single image; for
                                            // example, Count="2" with two File children fills
                                            // entries 0 and 1.
                                            int count = 0;

                                            if (xmlReader.GetAttribute("Count") != null)
                                            {
                                                count = Convert.ToInt16(xmlReader.GetAttribute("Count"));
                                                p.atmelInfo = new AtmelInfo[count];
                                            }
                                            else
                                            {
                                                p.atmelInfo = new AtmelInfo[1];
                                                p.atmelInfo[0] = new AtmelInfo();

                                                if (xmlReader.GetAttribute("Checksum") != null)
                                                {
                                                    p.atmelInfo[0].atmelFileChecksum = xmlReader.GetAttribute("Checksum");
                                                }
                                                else
                                                {
                                                    // A missing checksum is recorded as "N/A", and that
                                                    // text is later compared with a computed MD5 hash
                                                    // during validation.
                                                    p.atmelInfo[0].atmelFileChecksum = "N/A";
                                                }

                                                xmlReader.Read();
                                                if (xmlReader.NodeType == XmlNodeType.Text)
                                                {
                                                    p.atmelInfo[0].atmelFWName = xmlReader.Value.Trim();
                                                }
                                            }
                                        }
                                        else if (xmlReader.Name == "File")
                                        {
                                            // File entries fill the array in document order, with
                                            // atmelIndex as the slot.
                                            p.atmelInfo[atmelIndex] = new AtmelInfo();

                                            if (xmlReader.GetAttribute("fileCS") != null)
                                            {
                                                p.atmelInfo[atmelIndex].atmelFileChecksum = xmlReader.GetAttribute("fileCS");
                                            }
                                            else
                                            {
                                                p.atmelInfo[atmelIndex].atmelFileChecksum = "N/A";
                                            }

                                            if (xmlReader.GetAttribute("fwCS") != null)
                                            {
                                                string[] temp;

                                                // fwCS holds comma-separated firmware checksums,
                                                // each trimmed and appended in order; "ab12, cd34"
                                                // adds "ab12" and then "cd34".
                                                temp = xmlReader.GetAttribute("fwCS").Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                                                for (int i = 0; i < temp.Length; i++)
                                                {
                                                    p.atmelInfo[atmelIndex].atmelFWChecksum.Add(temp[i].Trim());
                                                }
                                            }

                                            xmlReader.Read();
                                            if (xmlReader.NodeType == XmlNodeType.Text)
                                            {
                                                p.atmelInfo[atmelIndex].atmelFWName = xmlReader.Value.Trim();
                                            }
                                            atmelIndex++;
                                        }
                                        else if (xmlReader.Name == "CSR")
                                        {
                                            // CSR, DSP, NXP and BIN elements each carry one
                                            // optional Checksum attribute and the image file name
                                            // as their text.
                                            if (xmlReader.GetAttribute("Checksum") != null)
                                            {
                                                p.csrChecksum = xmlReader.GetAttribute("Checksum");
                                            }
                                            else
                                            {
                                                p.csrChecksum = "N/A";
                                            }

                                            xmlReader.Read();
                                            if (xmlReader.NodeType == XmlNodeType.Text)
                                            {
                                                p.csrFWName = xmlReader.Value.Trim();
                                            }
                                        }
                                        else if (xmlReader.Name == "DSP")
                                        {
                                            if (xmlReader.GetAttribute("Checksum") != null)
                                            {
                                                p.dspChecksum = xmlReader.GetAttribute("Checksum");
                                            }
                                            else
                                            {
                                                p.dspChecksum = "N/A";
                                            }

                                            xmlReader.Read();
                                            if (xmlReader.NodeType == XmlNodeType.Text)
                                            {
                                                p.dspFWName = xmlReader.Value.Trim();
                                            }
                                        }
                                        else if (xmlReader.Name == "NXP")
                                        {
                                            if (xmlReader.GetAttribute("Checksum") != null)
                                            {
                                                p.nxpku84Checksum = xmlReader.GetAttribute("Checksum");
                                            }
                                            else
                                            {
                                                p.nxpku84Checksum = "N/A";
                                            }

                                            xmlReader.Read();
                                            if (xmlReader.NodeType == XmlNodeType.Text)
                                            {
                                                p.nxpku84FWName = xmlReader.Value.Trim();
                                            }
                                        }
                                        else if (xmlReader.Name == "BIN")
                                        {
                                            if (xmlReader.GetAttribute("Checksum") != null)
                                            {
                                                // The BIN element supplies the QCC3095 image
                                                // checksum and, below, its file name.
                                                p.qcc3095Checksum = xmlReader.GetAttribute("Checksum");
                                            }
                                            else
                                            {
                                                p.qcc3095Checksum = "N/A";
                                            }

                                            xmlReader.Read();
                                            if (xmlReader.NodeType == XmlNodeType.Text)
                                            {
                                                p.qcc3095FWName = xmlReader.Value.Trim();
                                            }
                                        }
                                        break;
                                    case XmlNodeType.Text:
                                        break;
                                    case XmlNodeType.Comment:
                                        break;
                                    case XmlNodeType.EndElement:
                                        break;
                                }
                            }
                            xmlReader.Close();
                            File.Delete(tempXMLFile);

                            // Check if firmware files exist & that they have the same md5 checksum specified in package
                            if (configInfo[p.product].atmel && p.atmelInfo == null)
                            {
                                continue;
                            }

                            if (configInfo[p.product].atmel)
                            {
                                bool atmelFilesValid = true;
                                // Every Atmel image must exist in the package folder, and its MD5
                                // hex string must equal the recorded file checksum in a
                                // case-sensitive comparison; one failure drops the whole package.
                                for (int i = 0; i < p.atmelInfo.Length; i++)
                                {
                                    if ((!File.Exists(AppConstants.DEFAULT_UPGRADE_DIR + "\\" + d.Name + "\\" + p.atmelInfo[i].atmelFWName)) || (RetrieveMD5HashFromFile(AppConstants.DEFAULT_UPGRADE_DIR + "\\" + d.Name + "\\" + p.atmelInfo[i].atmelFWName) != p.atmelInfo[i].atmelFileChecksum))
                                    {
                                        atmelFilesValid = false;
                                        break;
                                    }
                                }
                                if (!atmelFilesValid)
                                {
                                    continue;
                                }
                            }

                            // CSR and QCC3095 images get the same existence and checksum test when
                            // the product needs them; DSP and NXP entries are stored without a
                            // check here.
                            if ((configInfo[p.product].csr) && ((!File.Exists(AppConstants.DEFAULT_UPGRADE_DIR + "\\" + d.Name + "\\" + p.csrFWName)) || (RetrieveMD5HashFromFile(AppConstants.DEFAULT_UPGRADE_DIR + "\\" + d.Name + "\\" + p.csrFWName) != p.csrChecksum)))
                            {
                                continue;
                            }
                            if ((configInfo[p.product].qcc3095) && ((!File.Exists(AppConstants.DEFAULT_UPGRADE_DIR + "\\" + d.Name + "\\" + p.qcc3095FWName)) || (RetrieveMD5HashFromFile(AppConstants.DEFAULT_UPGRADE_DIR + "\\" + d.Name + "\\" + p.qcc3095FWName) != p.qcc3095Checksum)))
                            {
                                continue;
                            }

                            //Package is good.
                            if (upakList[p.product] == null)
                            {
                                upakList[p.product] = new List<PackageInfo>();
                            }
                            // Packages are appended in the order GetDirectories returns the
                            // folders.
                            upakList[p.product].Add(p);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                #pragma warning disable
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                // This static method has no Dispatcher of its own, so it shows the message box
                // directly.
                CustomMessageBox.Show("Error " + 1015 + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                #pragma warning restore
            }
        }

        /// <summary>
        /// Returns the MD5 of the whole file as the hex string from AccyUtils.ByteArrayToHexString;
        /// SearchUpgradePackages compares exactly this form with the manifest checksums.
        /// </summary>
        public static string RetrieveMD5HashFromFile(string fileName)
        {
            byte[] hashBytes = null;

            try
            {
                // FileMode.Open requires the file to exist; SearchUpgradePackages checks
                // File.Exists before calling.
                FileStream fileStream = new FileStream(fileName, FileMode.Open);
                MD5 md5 = new MD5CryptoServiceProvider();
                hashBytes = md5.ComputeHash(fileStream);
                fileStream.Close();
            }
            catch (Exception ex)
            {
                #pragma warning disable
                System.Diagnostics.Debug.WriteLine(ex.Message + Environment.NewLine + Environment.NewLine + "Stack Trace:" + Environment.NewLine + ex.StackTrace);
                CustomMessageBox.Show("Error " + 1015 + ": " + ex.Message, "APS", MessageBoxButton.OK, MessageBoxImage.Hand);
                #pragma warning restore
            }

            return AccyUtils.ByteArrayToHexString(hashBytes);
        }

        #endregion Public Methods
    }
}
