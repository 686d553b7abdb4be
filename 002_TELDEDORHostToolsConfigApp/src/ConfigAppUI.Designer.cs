namespace TELDEDOR.HostTools.ConfigApp
{
    partial class ConfigAppUI
    {
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ConfigAppUI));
            this.dynamicallyBuiltMenuToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.menuItemFile = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemFileConnection = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemFileLoad = new System.Windows.Forms.ToolStripMenuItem();
            this.dummyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemFileSave = new System.Windows.Forms.ToolStripMenuItem();
            this.dummyToolStripMenuItem1 = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemFileCreateStore = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemFileSep1 = new System.Windows.Forms.ToolStripSeparator();
            this.menuItemFileMerge = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemFileRunQuery = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemFileDump = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemFileSep2 = new System.Windows.Forms.ToolStripSeparator();
            this.menuItemFileOpen = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemFileChangeSystem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.menuItemFileExit = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemEntry = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemEntryRead = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemEntrySet = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemEntrySep1 = new System.Windows.Forms.ToolStripSeparator();
            this.menuItemEntryDelete = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemEntrySep2 = new System.Windows.Forms.ToolStripSeparator();
            this.menuItemEntryEditRaw = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemEntrySep3 = new System.Windows.Forms.ToolStripSeparator();
            this.menuItemStores = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemStores_TIFR = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemStores_I = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemStores_R = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemStores_T = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemStores_F = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemStores_IFR = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemBootmode = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemBootmodeNone = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemBootmodeSep1 = new System.Windows.Forms.ToolStripSeparator();
            this.menuItemBootmode0 = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemBootmode1 = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemBootmode2 = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemBootmode3 = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemBootmode4 = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemBootmode5 = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemBootmode6 = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemBootmode7 = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemBootmodeSep2 = new System.Windows.Forms.ToolStripSeparator();
            this.menuItemBootmodeDeleteOverride = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemBootmodeSep3 = new System.Windows.Forms.ToolStripSeparator();
            this.menuItemBootmodeShowOnlyOverrides = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemView = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemViewDynamic = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemViewSep1 = new System.Windows.Forms.ToolStripSeparator();
            this.menuItemViewShowOnlySet = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemViewShowInternalKeys = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemViewRawEditMode = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemFactory = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemFactorySet = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemFactoryRestore = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemFactoryRestoreAll = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemHelp = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemHelpFirmwareVersion = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemHelpContents = new System.Windows.Forms.ToolStripMenuItem();
            this.menuItemHelpAbout = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripContainer1 = new System.Windows.Forms.ToolStripContainer();
            this.toolStripFilter = new System.Windows.Forms.ToolStrip();
            this.toolStripLabel1 = new System.Windows.Forms.ToolStripLabel();
            this.toolStripTextBoxDynamicFilter = new System.Windows.Forms.ToolStripTextBox();
            this.toolStripCheckBoxKeysWithValues = new System.Windows.Forms.ToolStripControlHost(new System.Windows.Forms.CheckBox() );
            this.toolStripButtonClearFilter = new System.Windows.Forms.ToolStripButton();
            this.toolStripDropDownButtonFilterMode = new System.Windows.Forms.ToolStripDropDownButton();
            this.menuItemFilterDynamic = new System.Windows.Forms.ToolStripMenuItem();
            this.splitContainerSubsystems = new System.Windows.Forms.SplitContainer();
            this.layerFilter1 = new TELDEDOR.HostTools.ConfigApp.Controls.LayerFilter();
            this.advTreeKeys = new DevComponents.AdvTree.AdvTree();
            this.columnHeaderKeyCol0 = new DevComponents.AdvTree.ColumnHeader();
            this.columnHeaderKeyCol1 = new DevComponents.AdvTree.ColumnHeader();
            this.columnHeaderKeyCol2 = new DevComponents.AdvTree.ColumnHeader();
            this.nodeConnector = new DevComponents.AdvTree.NodeConnector();
            this.elementStyleNormal = new DevComponents.DotNetBar.ElementStyle();
            this.elementStylePopulated = new DevComponents.DotNetBar.ElementStyle();
            this.elementStyleSelected = new DevComponents.DotNetBar.ElementStyle();
            this.splitContainerMetadataKeyEditor = new System.Windows.Forms.SplitContainer();
            this.propertyGrid1 = new System.Windows.Forms.PropertyGrid();
            this.keyEditor1 = new TELDEDOR.HostTools.ConfigApp.Controls.KeyEditor();
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.statusStripMessage = new System.Windows.Forms.ToolStripStatusLabel();
            this.statusStripLastLoad = new System.Windows.Forms.ToolStripStatusLabel();
            this.statusStripUnsavedChanges = new System.Windows.Forms.ToolStripStatusLabel();
            this.advTreeChips = new DevComponents.AdvTree.AdvTree();
            this.columnHeaderChipName = new DevComponents.AdvTree.ColumnHeader();
            this.columnHeaderChipVersion = new DevComponents.AdvTree.ColumnHeader();
            this.columnHeaderChipDate = new DevComponents.AdvTree.ColumnHeader();
            this.columnHeaderChipDescription = new DevComponents.AdvTree.ColumnHeader();
            this.panelSubsystemEditor = new System.Windows.Forms.Panel();
            this.styleManager1 = new DevComponents.DotNetBar.StyleManager(this.components);
            this.panelChipSelector = new System.Windows.Forms.Panel();
            this.buttonSelectChip = new System.Windows.Forms.Button();
            this.buttonAddNewPsKey = new System.Windows.Forms.Button();
            this.menuStrip1.SuspendLayout();
            this.toolStripContainer1.TopToolStripPanel.SuspendLayout();
            this.toolStripContainer1.SuspendLayout();
            this.toolStripFilter.SuspendLayout();
            this.splitContainerSubsystems.Panel1.SuspendLayout();
            this.splitContainerSubsystems.Panel2.SuspendLayout();
            this.splitContainerSubsystems.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.advTreeKeys)).BeginInit();
            this.splitContainerMetadataKeyEditor.Panel1.SuspendLayout();
            this.splitContainerMetadataKeyEditor.Panel2.SuspendLayout();
            this.splitContainerMetadataKeyEditor.SuspendLayout();
            this.statusStrip1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.advTreeChips)).BeginInit();
            this.panelSubsystemEditor.SuspendLayout();
            this.panelChipSelector.SuspendLayout();
            this.SuspendLayout();
            // 
            // dynamicallyBuiltMenuToolStripMenuItem
            // 
            this.dynamicallyBuiltMenuToolStripMenuItem.Name = "dynamicallyBuiltMenuToolStripMenuItem";
            this.dynamicallyBuiltMenuToolStripMenuItem.Size = new System.Drawing.Size(193, 22);
            this.dynamicallyBuiltMenuToolStripMenuItem.Text = "Dynamically built menu";
            // 
            // menuStrip1
            // 
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuItemFile,
            this.menuItemEntry,
            this.menuItemStores,
            this.menuItemBootmode,
            this.menuItemView,
            this.menuItemFactory,
            this.menuItemHelp});
            this.menuStrip1.Location = new System.Drawing.Point(0, 0);
            this.menuStrip1.Name = "menuStrip1";
            this.menuStrip1.Size = new System.Drawing.Size(907, 24);
            this.menuStrip1.TabIndex = 20;
            this.menuStrip1.Text = "menuStrip1";
            // 
            // menuItemFile
            // 
            this.menuItemFile.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuItemFileConnection,
            this.menuItemFileLoad,
            this.menuItemFileSave,
            this.menuItemFileCreateStore,
            this.menuItemFileSep1,
            this.menuItemFileMerge,
            this.menuItemFileRunQuery,
            this.menuItemFileDump,
            this.menuItemFileSep2,
            this.menuItemFileOpen,
            this.menuItemFileChangeSystem,
            this.toolStripSeparator1,
            this.menuItemFileExit});
            this.menuItemFile.Name = "menuItemFile";
            this.menuItemFile.Size = new System.Drawing.Size(37, 20);
            this.menuItemFile.Text = "&File";
            // 
            // menuItemFileConnection
            // 
            this.menuItemFileConnection.Name = "menuItemFileConnection";
            this.menuItemFileConnection.Size = new System.Drawing.Size(190, 22);
            this.menuItemFileConnection.Text = "&Connection Settings...";
            this.menuItemFileConnection.Visible = false;
            this.menuItemFileConnection.Click += new System.EventHandler(this.menuItemFileConnection_Click);
            // 
            // menuItemFileLoad
            // 
            this.menuItemFileLoad.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.dummyToolStripMenuItem});
            this.menuItemFileLoad.Name = "menuItemFileLoad";
            this.menuItemFileLoad.Size = new System.Drawing.Size(190, 22);
            this.menuItemFileLoad.Text = "&Load Keys from";
            this.menuItemFileLoad.DropDownOpening += new System.EventHandler(this.menuItemFileLoad_DropDownOpening);
            // 
            // dummyToolStripMenuItem
            // 
            this.dummyToolStripMenuItem.Name = "dummyToolStripMenuItem";
            this.dummyToolStripMenuItem.Size = new System.Drawing.Size(117, 22);
            this.dummyToolStripMenuItem.Text = "Dummy";
            // 
            // menuItemFileSave
            // 
            this.menuItemFileSave.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.dummyToolStripMenuItem1});
            this.menuItemFileSave.Name = "menuItemFileSave";
            this.menuItemFileSave.Size = new System.Drawing.Size(190, 22);
            this.menuItemFileSave.Text = "&Save Keys to";
            this.menuItemFileSave.DropDownOpening += new System.EventHandler(this.menuItemFileSave_DropDownOpening);
            // 
            // dummyToolStripMenuItem1
            // 
            this.dummyToolStripMenuItem1.Name = "dummyToolStripMenuItem1";
            this.dummyToolStripMenuItem1.Size = new System.Drawing.Size(117, 22);
            this.dummyToolStripMenuItem1.Text = "Dummy";
            // 
            // menuItemFileCreateStore
            // 
            this.menuItemFileCreateStore.Name = "menuItemFileCreateStore";
            this.menuItemFileCreateStore.Size = new System.Drawing.Size(190, 22);
            this.menuItemFileCreateStore.Text = "Create &Key Store...";
            this.menuItemFileCreateStore.Visible = false;
            this.menuItemFileCreateStore.Click += new System.EventHandler(this.menuItemFileCreateStore_Click);
            // 
            // menuItemFileSep1
            // 
            this.menuItemFileSep1.Name = "menuItemFileSep1";
            this.menuItemFileSep1.Size = new System.Drawing.Size(187, 6);
            // 
            // menuItemFileMerge
            // 
            this.menuItemFileMerge.Enabled = false;
            this.menuItemFileMerge.Name = "menuItemFileMerge";
            this.menuItemFileMerge.Size = new System.Drawing.Size(190, 22);
            this.menuItemFileMerge.Text = "&Merge...";
            this.menuItemFileMerge.Visible = false;
            // 
            // menuItemFileRunQuery
            // 
            this.menuItemFileRunQuery.Enabled = false;
            this.menuItemFileRunQuery.Name = "menuItemFileRunQuery";
            this.menuItemFileRunQuery.Size = new System.Drawing.Size(190, 22);
            this.menuItemFileRunQuery.Text = "Run &Query";
            this.menuItemFileRunQuery.Visible = false;
            // 
            // menuItemFileDump
            // 
            this.menuItemFileDump.Enabled = false;
            this.menuItemFileDump.Name = "menuItemFileDump";
            this.menuItemFileDump.Size = new System.Drawing.Size(190, 22);
            this.menuItemFileDump.Text = "&Dump";
            this.menuItemFileDump.Visible = false;
            // 
            // menuItemFileSep2
            // 
            this.menuItemFileSep2.Name = "menuItemFileSep2";
            this.menuItemFileSep2.Size = new System.Drawing.Size(187, 6);
            this.menuItemFileSep2.Visible = false;
            // 
            // menuItemFileOpen
            // 
            this.menuItemFileOpen.Name = "menuItemFileOpen";
            this.menuItemFileOpen.Size = new System.Drawing.Size(190, 22);
            this.menuItemFileOpen.Text = "&Open Database...";
            this.menuItemFileOpen.Click += new System.EventHandler(this.menuItemFileOpen_Click);
            // 
            // menuItemFileChangeSystem
            // 
            this.menuItemFileChangeSystem.Name = "menuItemFileChangeSystem";
            this.menuItemFileChangeSystem.Size = new System.Drawing.Size(190, 22);
            this.menuItemFileChangeSystem.Text = "Change System";
            this.menuItemFileChangeSystem.Click += new System.EventHandler(this.menuItemFileChangeSystem_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(187, 6);
            // 
            // menuItemFileExit
            // 
            this.menuItemFileExit.Name = "menuItemFileExit";
            this.menuItemFileExit.Size = new System.Drawing.Size(190, 22);
            this.menuItemFileExit.Text = "E&xit";
            this.menuItemFileExit.Click += new System.EventHandler(this.menuItemFileExit_Click);
            // 
            // menuItemEntry
            // 
            this.menuItemEntry.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuItemEntryRead,
            this.menuItemEntrySet,
            this.menuItemEntrySep1,
            this.menuItemEntryDelete,
            this.menuItemEntrySep2,
            this.menuItemEntryEditRaw,
            this.menuItemEntrySep3});
            this.menuItemEntry.Enabled = false;
            this.menuItemEntry.Name = "menuItemEntry";
            this.menuItemEntry.Size = new System.Drawing.Size(46, 20);
            this.menuItemEntry.Text = "E&ntry";
            this.menuItemEntry.Visible = false;
            // 
            // menuItemEntryRead
            // 
            this.menuItemEntryRead.Name = "menuItemEntryRead";
            this.menuItemEntryRead.Size = new System.Drawing.Size(137, 22);
            this.menuItemEntryRead.Text = "&Read Entry";
            // 
            // menuItemEntrySet
            // 
            this.menuItemEntrySet.Name = "menuItemEntrySet";
            this.menuItemEntrySet.Size = new System.Drawing.Size(137, 22);
            this.menuItemEntrySet.Text = "&Set Entry";
            // 
            // menuItemEntrySep1
            // 
            this.menuItemEntrySep1.Name = "menuItemEntrySep1";
            this.menuItemEntrySep1.Size = new System.Drawing.Size(134, 6);
            // 
            // menuItemEntryDelete
            // 
            this.menuItemEntryDelete.Name = "menuItemEntryDelete";
            this.menuItemEntryDelete.Size = new System.Drawing.Size(137, 22);
            this.menuItemEntryDelete.Text = "&Delete Entry";
            // 
            // menuItemEntrySep2
            // 
            this.menuItemEntrySep2.Name = "menuItemEntrySep2";
            this.menuItemEntrySep2.Size = new System.Drawing.Size(134, 6);
            // 
            // menuItemEntryEditRaw
            // 
            this.menuItemEntryEditRaw.Name = "menuItemEntryEditRaw";
            this.menuItemEntryEditRaw.Size = new System.Drawing.Size(137, 22);
            this.menuItemEntryEditRaw.Text = "&Edit Raw";
            // 
            // menuItemEntrySep3
            // 
            this.menuItemEntrySep3.Name = "menuItemEntrySep3";
            this.menuItemEntrySep3.Size = new System.Drawing.Size(134, 6);
            // 
            // menuItemStores
            // 
            this.menuItemStores.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuItemStores_TIFR,
            this.menuItemStores_I,
            this.menuItemStores_R,
            this.menuItemStores_T,
            this.menuItemStores_F,
            this.menuItemStores_IFR});
            this.menuItemStores.Enabled = false;
            this.menuItemStores.Name = "menuItemStores";
            this.menuItemStores.Size = new System.Drawing.Size(51, 20);
            this.menuItemStores.Text = "S&tores";
            this.menuItemStores.Visible = false;
            // 
            // menuItemStores_TIFR
            // 
            this.menuItemStores_TIFR.Checked = true;
            this.menuItemStores_TIFR.CheckState = System.Windows.Forms.CheckState.Checked;
            this.menuItemStores_TIFR.Name = "menuItemStores_TIFR";
            this.menuItemStores_TIFR.Size = new System.Drawing.Size(201, 22);
            this.menuItemStores_TIFR.Text = "&All (TIFR)";
            // 
            // menuItemStores_I
            // 
            this.menuItemStores_I.Name = "menuItemStores_I";
            this.menuItemStores_I.Size = new System.Drawing.Size(201, 22);
            this.menuItemStores_I.Text = "&Implementation Only (I)";
            // 
            // menuItemStores_R
            // 
            this.menuItemStores_R.Name = "menuItemStores_R";
            this.menuItemStores_R.Size = new System.Drawing.Size(201, 22);
            this.menuItemStores_R.Text = "R&OM Only (R)";
            // 
            // menuItemStores_T
            // 
            this.menuItemStores_T.Name = "menuItemStores_T";
            this.menuItemStores_T.Size = new System.Drawing.Size(201, 22);
            this.menuItemStores_T.Text = "RA&M Only (T)";
            // 
            // menuItemStores_F
            // 
            this.menuItemStores_F.Name = "menuItemStores_F";
            this.menuItemStores_F.Size = new System.Drawing.Size(201, 22);
            this.menuItemStores_F.Text = "&Factory Only (F)";
            // 
            // menuItemStores_IFR
            // 
            this.menuItemStores_IFR.Name = "menuItemStores_IFR";
            this.menuItemStores_IFR.Size = new System.Drawing.Size(201, 22);
            this.menuItemStores_IFR.Text = "&Not RAM (IFR)";
            // 
            // menuItemBootmode
            // 
            this.menuItemBootmode.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuItemBootmodeNone,
            this.menuItemBootmodeSep1,
            this.menuItemBootmode0,
            this.menuItemBootmode1,
            this.menuItemBootmode2,
            this.menuItemBootmode3,
            this.menuItemBootmode4,
            this.menuItemBootmode5,
            this.menuItemBootmode6,
            this.menuItemBootmode7,
            this.menuItemBootmodeSep2,
            this.menuItemBootmodeDeleteOverride,
            this.menuItemBootmodeSep3,
            this.menuItemBootmodeShowOnlyOverrides});
            this.menuItemBootmode.Enabled = false;
            this.menuItemBootmode.Name = "menuItemBootmode";
            this.menuItemBootmode.Size = new System.Drawing.Size(75, 20);
            this.menuItemBootmode.Text = "B&ootmode";
            this.menuItemBootmode.Visible = false;
            // 
            // menuItemBootmodeNone
            // 
            this.menuItemBootmodeNone.Checked = true;
            this.menuItemBootmodeNone.CheckState = System.Windows.Forms.CheckState.Checked;
            this.menuItemBootmodeNone.Name = "menuItemBootmodeNone";
            this.menuItemBootmodeNone.Size = new System.Drawing.Size(184, 22);
            this.menuItemBootmodeNone.Text = "None";
            // 
            // menuItemBootmodeSep1
            // 
            this.menuItemBootmodeSep1.Name = "menuItemBootmodeSep1";
            this.menuItemBootmodeSep1.Size = new System.Drawing.Size(181, 6);
            // 
            // menuItemBootmode0
            // 
            this.menuItemBootmode0.Name = "menuItemBootmode0";
            this.menuItemBootmode0.Size = new System.Drawing.Size(184, 22);
            this.menuItemBootmode0.Text = "Bootmode 0";
            // 
            // menuItemBootmode1
            // 
            this.menuItemBootmode1.Name = "menuItemBootmode1";
            this.menuItemBootmode1.Size = new System.Drawing.Size(184, 22);
            this.menuItemBootmode1.Text = "Bootmode 1";
            // 
            // menuItemBootmode2
            // 
            this.menuItemBootmode2.Name = "menuItemBootmode2";
            this.menuItemBootmode2.Size = new System.Drawing.Size(184, 22);
            this.menuItemBootmode2.Text = "Bootmode 2";
            // 
            // menuItemBootmode3
            // 
            this.menuItemBootmode3.Name = "menuItemBootmode3";
            this.menuItemBootmode3.Size = new System.Drawing.Size(184, 22);
            this.menuItemBootmode3.Text = "Bootmode 3";
            // 
            // menuItemBootmode4
            // 
            this.menuItemBootmode4.Name = "menuItemBootmode4";
            this.menuItemBootmode4.Size = new System.Drawing.Size(184, 22);
            this.menuItemBootmode4.Text = "Bootmode 4";
            // 
            // menuItemBootmode5
            // 
            this.menuItemBootmode5.Name = "menuItemBootmode5";
            this.menuItemBootmode5.Size = new System.Drawing.Size(184, 22);
            this.menuItemBootmode5.Text = "Bootmode 5";
            // 
            // menuItemBootmode6
            // 
            this.menuItemBootmode6.Name = "menuItemBootmode6";
            this.menuItemBootmode6.Size = new System.Drawing.Size(184, 22);
            this.menuItemBootmode6.Text = "Bootmode 6";
            // 
            // menuItemBootmode7
            // 
            this.menuItemBootmode7.Name = "menuItemBootmode7";
            this.menuItemBootmode7.Size = new System.Drawing.Size(184, 22);
            this.menuItemBootmode7.Text = "Bootmode 7";
            // 
            // menuItemBootmodeSep2
            // 
            this.menuItemBootmodeSep2.Name = "menuItemBootmodeSep2";
            this.menuItemBootmodeSep2.Size = new System.Drawing.Size(181, 6);
            // 
            // menuItemBootmodeDeleteOverride
            // 
            this.menuItemBootmodeDeleteOverride.Name = "menuItemBootmodeDeleteOverride";
            this.menuItemBootmodeDeleteOverride.Size = new System.Drawing.Size(184, 22);
            this.menuItemBootmodeDeleteOverride.Text = "Delete Override";
            // 
            // menuItemBootmodeSep3
            // 
            this.menuItemBootmodeSep3.Name = "menuItemBootmodeSep3";
            this.menuItemBootmodeSep3.Size = new System.Drawing.Size(181, 6);
            // 
            // menuItemBootmodeShowOnlyOverrides
            // 
            this.menuItemBootmodeShowOnlyOverrides.Name = "menuItemBootmodeShowOnlyOverrides";
            this.menuItemBootmodeShowOnlyOverrides.Size = new System.Drawing.Size(184, 22);
            this.menuItemBootmodeShowOnlyOverrides.Text = "Show Only Overrides";
            // 
            // menuItemView
            // 
            this.menuItemView.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuItemViewDynamic,
            this.menuItemViewSep1,
            this.menuItemViewShowOnlySet,
            this.menuItemViewShowInternalKeys,
            this.menuItemViewRawEditMode});
            this.menuItemView.Enabled = false;
            this.menuItemView.Name = "menuItemView";
            this.menuItemView.Size = new System.Drawing.Size(44, 20);
            this.menuItemView.Text = "&View";
            this.menuItemView.DropDownOpening += new System.EventHandler(this.menuItemView_DropDownOpening);
            // 
            // menuItemViewDynamic
            // 
            this.menuItemViewDynamic.Name = "menuItemViewDynamic";
            this.menuItemViewDynamic.Size = new System.Drawing.Size(196, 22);
            this.menuItemViewDynamic.Text = "Dynamically populated";
            // 
            // menuItemViewSep1
            // 
            this.menuItemViewSep1.Name = "menuItemViewSep1";
            this.menuItemViewSep1.Size = new System.Drawing.Size(193, 6);
            // 
            // menuItemViewShowOnlySet
            // 
            this.menuItemViewShowOnlySet.Enabled = true;
            this.menuItemViewShowOnlySet.Name = "menuItemViewShowOnlySet";
            this.menuItemViewShowOnlySet.Size = new System.Drawing.Size(196, 22);
            this.menuItemViewShowOnlySet.Text = "Show Only Set";
            this.menuItemViewShowOnlySet.ToolTipText = "Show only keys that have values present";
            this.menuItemViewShowOnlySet.Visible = true;
            this.menuItemViewShowOnlySet.Click += new System.EventHandler(this.menuItemViewShowOnlySet_Click);
            this.menuItemViewShowOnlySet.CheckedChanged += new System.EventHandler(this.menuItemViewShowOnlySet_CheckedChanged);
            // 
            // menuItemViewShowInternalKeys
            // 
            this.menuItemViewShowInternalKeys.Enabled = true;
            this.menuItemViewShowInternalKeys.Name = "menuItemViewShowInternalKeys";
            this.menuItemViewShowInternalKeys.Size = new System.Drawing.Size(196, 22);
            this.menuItemViewShowInternalKeys.Text = "Show Internal Keys";
            this.menuItemViewShowInternalKeys.ToolTipText = "Include raw keys for which types are not known (Internal Keys)";
            this.menuItemViewShowInternalKeys.Visible = true;
            this.menuItemViewShowInternalKeys.Click += new System.EventHandler(this.menuItemViewShowInternalKeys_Click);
            // 
            // menuItemViewRawEditMode
            // 
            this.menuItemViewRawEditMode.Name = "menuItemViewRawEditMode";
            this.menuItemViewRawEditMode.Size = new System.Drawing.Size(196, 22);
            this.menuItemViewRawEditMode.Text = "&Raw Edit Mode";
            this.menuItemViewRawEditMode.Click += new System.EventHandler(this.menuItemViewRawEditMode_Click);
            // 
            // menuItemFactory
            // 
            this.menuItemFactory.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuItemFactorySet,
            this.menuItemFactoryRestore,
            this.menuItemFactoryRestoreAll});
            this.menuItemFactory.Enabled = false;
            this.menuItemFactory.Name = "menuItemFactory";
            this.menuItemFactory.Size = new System.Drawing.Size(58, 20);
            this.menuItemFactory.Text = "Factor&y";
            this.menuItemFactory.Visible = false;
            // 
            // menuItemFactorySet
            // 
            this.menuItemFactorySet.Name = "menuItemFactorySet";
            this.menuItemFactorySet.Size = new System.Drawing.Size(172, 22);
            this.menuItemFactorySet.Text = "Factory &Set";
            // 
            // menuItemFactoryRestore
            // 
            this.menuItemFactoryRestore.Name = "menuItemFactoryRestore";
            this.menuItemFactoryRestore.Size = new System.Drawing.Size(172, 22);
            this.menuItemFactoryRestore.Text = "Factory &Restore";
            // 
            // menuItemFactoryRestoreAll
            // 
            this.menuItemFactoryRestoreAll.Name = "menuItemFactoryRestoreAll";
            this.menuItemFactoryRestoreAll.Size = new System.Drawing.Size(172, 22);
            this.menuItemFactoryRestoreAll.Text = "Factory Restore &All";
            // 
            // menuItemHelp
            // 
            this.menuItemHelp.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuItemHelpFirmwareVersion,
            this.menuItemHelpContents,
            this.menuItemHelpAbout});
            this.menuItemHelp.Name = "menuItemHelp";
            this.menuItemHelp.Size = new System.Drawing.Size(44, 20);
            this.menuItemHelp.Text = "&Help";
            // 
            // menuItemHelpFirmwareVersion
            // 
            this.menuItemHelpFirmwareVersion.Enabled = false;
            this.menuItemHelpFirmwareVersion.Name = "menuItemHelpFirmwareVersion";
            this.menuItemHelpFirmwareVersion.Size = new System.Drawing.Size(165, 22);
            this.menuItemHelpFirmwareVersion.Text = "&Firmware Version";
            this.menuItemHelpFirmwareVersion.Visible = false;
            // 
            // menuItemHelpContents
            // 
            this.menuItemHelpContents.Name = "menuItemHelpContents";
            this.menuItemHelpContents.Size = new System.Drawing.Size(165, 22);
            this.menuItemHelpContents.Text = "Help &Contents";
            this.menuItemHelpContents.Visible = false;
            this.menuItemHelpContents.Click += new System.EventHandler(this.menuItemHelpContents_Click);
            // 
            // menuItemHelpAbout
            // 
            this.menuItemHelpAbout.Name = "menuItemHelpAbout";
            this.menuItemHelpAbout.Size = new System.Drawing.Size(165, 22);
            this.menuItemHelpAbout.Text = "&About";
            this.menuItemHelpAbout.Click += new System.EventHandler(this.menuItemHelpAbout_Click);
            // 
            // toolStripContainer1
            // 
            // 
            // toolStripContainer1.BottomToolStripPanel
            // 
            this.toolStripContainer1.BottomToolStripPanelVisible = false;
            // 
            // toolStripContainer1.ContentPanel
            // 
            this.toolStripContainer1.ContentPanel.Size = new System.Drawing.Size(907, 1);
            this.toolStripContainer1.Dock = System.Windows.Forms.DockStyle.Top;
            this.toolStripContainer1.LeftToolStripPanelVisible = false;
            this.toolStripContainer1.Location = new System.Drawing.Point(0, 24);
            this.toolStripContainer1.Name = "toolStripContainer1";
            this.toolStripContainer1.RightToolStripPanelVisible = false;
            this.toolStripContainer1.Size = new System.Drawing.Size(907, 26);
            this.toolStripContainer1.TabIndex = 31;
            this.toolStripContainer1.Text = "toolStripContainer1";
            // 
            // toolStripContainer1.TopToolStripPanel
            // 
            this.toolStripContainer1.TopToolStripPanel.Controls.Add(this.toolStripFilter);
            // 
            // toolStripFilter
            // 
            this.toolStripFilter.Dock = System.Windows.Forms.DockStyle.None;
            this.toolStripFilter.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden;
            this.toolStripFilter.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripLabel1,
            this.toolStripTextBoxDynamicFilter,
            this.toolStripCheckBoxKeysWithValues,
            this.toolStripButtonClearFilter,
            this.toolStripDropDownButtonFilterMode});
            this.toolStripFilter.Location = new System.Drawing.Point(0, 0);
            this.toolStripFilter.Name = "toolStripFilter";
            this.toolStripFilter.Size = new System.Drawing.Size(907, 25);
            this.toolStripFilter.Stretch = true;
            this.toolStripFilter.TabIndex = 29;
            this.toolStripFilter.Text = "ToolStrip1";
            // 
            // toolStripLabel1
            // 
            this.toolStripLabel1.Name = "toolStripLabel1";
            this.toolStripLabel1.Size = new System.Drawing.Size(33, 22);
            this.toolStripLabel1.Text = "Filter";
            // 
            // toolStripTextBoxDynamicFilter
            // 
            this.toolStripTextBoxDynamicFilter.Name = "toolStripTextBoxDynamicFilter";
            this.toolStripTextBoxDynamicFilter.TextBox.MinimumSize = new System.Drawing.Size(337, 0);
            this.toolStripTextBoxDynamicFilter.Size = new System.Drawing.Size(337, 25);
            this.toolStripTextBoxDynamicFilter.ToolTipText = "Enter filter text";
            this.toolStripTextBoxDynamicFilter.TextChanged += new System.EventHandler(this.toolStripTextBoxDynamicFilter_TextChanged);
            // 
            // toolStripCheckBoxKeysWithValues
            // 
            this.toolStripCheckBoxKeysWithValues.Control.MinimumSize = new System.Drawing.Size(200, 0);
            this.toolStripCheckBoxKeysWithValues.Margin = new System.Windows.Forms.Padding(5, 1, 0, 2);
            this.toolStripCheckBoxKeysWithValues.Name = "toolStripCheckBoxKeysWithValues";
            this.toolStripCheckBoxKeysWithValues.Text = "&Keys with values set";
            this.toolStripCheckBoxKeysWithValues.ToolTipText = "Show only keys that have values present";
            this.toolStripCheckBoxKeysWithValues.Control.Click += new System.EventHandler(this.toolStripCheckBoxKeysWithValues_Click);
            // 
            // toolStripButtonClearFilter
            // 
            this.toolStripButtonClearFilter.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonClearFilter.Enabled = false;
            this.toolStripButtonClearFilter.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButtonClearFilter.Image")));
            this.toolStripButtonClearFilter.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonClearFilter.Name = "toolStripButtonClearFilter";
            this.toolStripButtonClearFilter.Size = new System.Drawing.Size(23, 22);
            this.toolStripButtonClearFilter.Text = "ToolStripButton1";
            this.toolStripButtonClearFilter.ToolTipText = "Erase the filter";
            this.toolStripButtonClearFilter.Click += new System.EventHandler(this.toolStripButtonClearFilter_Click);
            // 
            // toolStripDropDownButtonFilterMode
            // 
            this.toolStripDropDownButtonFilterMode.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripDropDownButtonFilterMode.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.menuItemFilterDynamic});
            this.toolStripDropDownButtonFilterMode.Image = global::TELDEDOR.HostTools.ConfigApp.Properties.Resources.filter;
            this.toolStripDropDownButtonFilterMode.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripDropDownButtonFilterMode.Name = "toolStripDropDownButtonFilterMode";
            this.toolStripDropDownButtonFilterMode.Size = new System.Drawing.Size(29, 22);
            this.toolStripDropDownButtonFilterMode.Text = "ToolStripSplitButton1";
            this.toolStripDropDownButtonFilterMode.ToolTipText = "Select the filter columns";
            // 
            // menuItemFilterDynamic
            // 
            this.menuItemFilterDynamic.Name = "menuItemFilterDynamic";
            this.menuItemFilterDynamic.Size = new System.Drawing.Size(196, 22);
            this.menuItemFilterDynamic.Text = "Dynamically populated";
            // 
            // splitContainerSubsystems
            // 
            this.splitContainerSubsystems.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainerSubsystems.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.splitContainerSubsystems.Location = new System.Drawing.Point(0, 0);
            this.splitContainerSubsystems.Name = "splitContainerSubsystems";
            // 
            // splitContainerSubsystems.Panel1
            // 
            this.splitContainerSubsystems.Panel1.Controls.Add(this.buttonAddNewPsKey);
            this.splitContainerSubsystems.Panel1.Controls.Add(this.layerFilter1);
            this.splitContainerSubsystems.Panel1.Controls.Add(this.advTreeKeys);
            this.splitContainerSubsystems.Panel1MinSize = 395;
            // 
            // splitContainerSubsystems.Panel2
            // 
            this.splitContainerSubsystems.Panel2.Controls.Add(this.splitContainerMetadataKeyEditor);
            this.splitContainerSubsystems.Size = new System.Drawing.Size(898, 398);
            this.splitContainerSubsystems.SplitterDistance = 395;
            this.splitContainerSubsystems.TabIndex = 32;
            this.splitContainerSubsystems.TabStop = false;
            // 
            // layerFilter1
            // 
            this.layerFilter1.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.layerFilter1.BackColor = System.Drawing.SystemColors.Control;
            this.layerFilter1.EditableLayerMask = ((uint)(32768u));
            this.layerFilter1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.layerFilter1.ForeColor = System.Drawing.SystemColors.ControlText;
            this.layerFilter1.Location = new System.Drawing.Point(3, 282);
            this.layerFilter1.Name = "layerFilter1";
            this.layerFilter1.Size = new System.Drawing.Size(389, 116);
            this.layerFilter1.TabIndex = 39;
            this.layerFilter1.BeforeLayerChanges += new System.EventHandler<System.ComponentModel.CancelEventArgs>(this.layerFilter1_BeforeLayerChanges);
            this.layerFilter1.AfterLayerChanged += new System.EventHandler<TELDEDOR.HostTools.ConfigApp.Controls.LayerEventArgs>(this.layerFilter1_AfterLayerChanged);
            this.layerFilter1.SizeChanged += new System.EventHandler(this.layerFilter1_SizeChanged);
            // 
            // buttonAddNewPsKey
            // 
            this.buttonAddNewPsKey.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonAddNewPsKey.Location = new System.Drawing.Point(259, 330);
            this.buttonAddNewPsKey.Name = "buttonAddNewPsKey";
            this.buttonAddNewPsKey.Size = new System.Drawing.Size(130, 23);
            this.buttonAddNewPsKey.TabIndex = 37;
            this.buttonAddNewPsKey.Text = "Add new PS key";
            this.buttonAddNewPsKey.UseVisualStyleBackColor = true;
            this.buttonAddNewPsKey.Visible = false;
            this.buttonAddNewPsKey.Click += new System.EventHandler(this.buttonAddNewPsKey_Click);
            // 
            // advTreeKeys
            // 
            this.advTreeKeys.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline;
            this.advTreeKeys.AllowDrop = true;
            this.advTreeKeys.AllowUserToReorderColumns = true;
            this.advTreeKeys.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.advTreeKeys.BackColor = System.Drawing.SystemColors.Window;
            // 
            // 
            // 
            this.advTreeKeys.BackgroundStyle.Class = "TreeBorderKey";
            this.advTreeKeys.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // columns
            this.advTreeKeys.Columns.Add(this.columnHeaderKeyCol0);
            this.advTreeKeys.Columns.Add(this.columnHeaderKeyCol1);
            this.advTreeKeys.Columns.Add(this.columnHeaderKeyCol2);
            this.advTreeKeys.DragDropEnabled = false;
            this.advTreeKeys.DragDropNodeCopyEnabled = false;
            this.advTreeKeys.ExpandWidth = 24;
            this.advTreeKeys.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.advTreeKeys.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            this.advTreeKeys.Location = new System.Drawing.Point(3, 3);
            this.advTreeKeys.Name = "advTreeKeys";
            this.advTreeKeys.NodesConnector = this.nodeConnector;
            this.advTreeKeys.NodeStyle = this.elementStyleNormal;
            this.advTreeKeys.PathSeparator = ";";
            this.advTreeKeys.SelectionBoxStyle = DevComponents.AdvTree.eSelectionStyle.HighlightCells;
            this.advTreeKeys.Size = new System.Drawing.Size(389, 273);
            this.advTreeKeys.Styles.Add(this.elementStyleNormal);
            this.advTreeKeys.Styles.Add(this.elementStylePopulated);
            this.advTreeKeys.Styles.Add(this.elementStyleSelected);
            this.advTreeKeys.TabIndex = 35;
            this.advTreeKeys.AfterExpand += new DevComponents.AdvTree.AdvTreeNodeEventHandler(this.advTreeKeys_AfterExpand);
            this.advTreeKeys.BeforeExpand += new DevComponents.AdvTree.AdvTreeNodeCancelEventHandler(this.advTreeKeys_BeforeExpand);
            this.advTreeKeys.BeforeNodeSelect += new DevComponents.AdvTree.AdvTreeNodeCancelEventHandler(this.advTreeKeys_BeforeNodeSelect);
            this.advTreeKeys.AfterNodeSelect += new DevComponents.AdvTree.AdvTreeNodeEventHandler(this.advTreeKeys_AfterNodeSelect);
            // 
            // columnHeaderKeyCol0
            // 
            this.columnHeaderKeyCol0.ColumnName = "KeyCol0";
            this.columnHeaderKeyCol0.Editable = false;
            this.columnHeaderKeyCol0.Image = global::TELDEDOR.HostTools.ConfigApp.Properties.Resources.filter;
            this.columnHeaderKeyCol0.ImageAlignment = DevComponents.AdvTree.eColumnImageAlignment.Right;
            this.columnHeaderKeyCol0.MinimumWidth = 70;
            this.columnHeaderKeyCol0.Name = "columnHeaderKeyCol0";
            this.columnHeaderKeyCol0.SortingEnabled = false;
            this.columnHeaderKeyCol0.Text = "KeyCol0";
            this.columnHeaderKeyCol0.Width.Absolute = 150;
            this.columnHeaderKeyCol0.Click += new System.EventHandler(this.columnHeaderXxxx_Click);
            // 
            // columnHeaderKeyCol1
            // 
            this.columnHeaderKeyCol1.ColumnName = "KeyCol1";
            this.columnHeaderKeyCol1.Editable = false;
            this.columnHeaderKeyCol1.Image = global::TELDEDOR.HostTools.ConfigApp.Properties.Resources.filter;
            this.columnHeaderKeyCol1.ImageAlignment = DevComponents.AdvTree.eColumnImageAlignment.Right;
            this.columnHeaderKeyCol1.MinimumWidth = 70;
            this.columnHeaderKeyCol1.Name = "columnHeaderKeyCol1";
            this.columnHeaderKeyCol1.SortingEnabled = false;
            this.columnHeaderKeyCol1.Text = "KeyCol1";
            this.columnHeaderKeyCol1.Width.Absolute = 150;
            this.columnHeaderKeyCol1.Click += new System.EventHandler(this.columnHeaderXxxx_Click);
            // 
            // columnHeaderKeyCol2
            // 
            this.columnHeaderKeyCol2.ColumnName = "KeyCol2";
            this.columnHeaderKeyCol2.Editable = false;
            this.columnHeaderKeyCol2.Image = global::TELDEDOR.HostTools.ConfigApp.Properties.Resources.filter;
            this.columnHeaderKeyCol2.ImageAlignment = DevComponents.AdvTree.eColumnImageAlignment.Right;
            this.columnHeaderKeyCol2.MinimumWidth = 70;
            this.columnHeaderKeyCol2.Name = "columnHeaderKeyCol2";
            this.columnHeaderKeyCol2.SortingEnabled = false;
            this.columnHeaderKeyCol2.Text = "KeyCol2";
            this.columnHeaderKeyCol2.Width.Absolute = 150;
            this.columnHeaderKeyCol2.Click += new System.EventHandler(this.columnHeaderXxxx_Click);
            // 
            // nodeConnector
            // 
            this.nodeConnector.LineColor = System.Drawing.SystemColors.ControlText;
            // 
            // elementStyleNormal
            // 
            this.elementStyleNormal.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.elementStyleNormal.Name = "elementStyleNormal";
            this.elementStyleNormal.TextColor = System.Drawing.SystemColors.ControlText;
            // 
            // elementStylePopulated
            // 
            this.elementStylePopulated.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.elementStylePopulated.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold | System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.elementStylePopulated.Name = "elementStylePopulated";
            // 
            // elementStyleSelected
            // 
            this.elementStyleSelected.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            this.elementStyleSelected.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.elementStyleSelected.Name = "elementStyleSelected";
            // 
            // splitContainerMetadataKeyEditor
            // 
            this.splitContainerMetadataKeyEditor.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainerMetadataKeyEditor.Location = new System.Drawing.Point(0, 0);
            this.splitContainerMetadataKeyEditor.Name = "splitContainerMetadataKeyEditor";
            // 
            // splitContainerMetadataKeyEditor.Panel1
            // 
            this.splitContainerMetadataKeyEditor.Panel1.Controls.Add(this.propertyGrid1);
            // 
            // splitContainerMetadataKeyEditor.Panel2
            // 
            this.splitContainerMetadataKeyEditor.Panel2.Controls.Add(this.keyEditor1);
            this.splitContainerMetadataKeyEditor.Size = new System.Drawing.Size(499, 398);
            this.splitContainerMetadataKeyEditor.SplitterDistance = 208;
            this.splitContainerMetadataKeyEditor.TabIndex = 36;
            this.splitContainerMetadataKeyEditor.TabStop = false;
            // 
            // propertyGrid1
            // 
            this.propertyGrid1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.propertyGrid1.Location = new System.Drawing.Point(0, 0);
            this.propertyGrid1.Name = "propertyGrid1";
            this.propertyGrid1.Size = new System.Drawing.Size(208, 398);
            this.propertyGrid1.TabIndex = 38;
            this.propertyGrid1.TabStop = false;
            // 
            // keyEditor1
            // 
            this.keyEditor1.AutoValidate = System.Windows.Forms.AutoValidate.Disable;
            this.keyEditor1.BackColor = System.Drawing.SystemColors.Control;
            this.keyEditor1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.keyEditor1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.keyEditor1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.keyEditor1.ForeColor = System.Drawing.SystemColors.ControlText;
            this.keyEditor1.Location = new System.Drawing.Point(0, 0);
            this.keyEditor1.Name = "keyEditor1";
            this.keyEditor1.Size = new System.Drawing.Size(287, 398);
            this.keyEditor1.TabIndex = 36;
            this.keyEditor1.ValueChanged += new System.EventHandler(this.keyEditor1_ValueChanged);
            this.keyEditor1.IndexesChanged += new System.EventHandler(this.keyEditor1_IndexesChanged);
            // 
            // statusStrip1
            // 
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.statusStripMessage,
            this.statusStripLastLoad,
            this.statusStripUnsavedChanges});
            this.statusStrip1.Location = new System.Drawing.Point(0, 611);
            this.statusStrip1.Name = "statusStrip1";
            this.statusStrip1.Size = new System.Drawing.Size(907, 24);
            this.statusStrip1.TabIndex = 33;
            this.statusStrip1.Text = "statusStrip1";
            // 
            // statusStripMessage
            // 
            this.statusStripMessage.AutoSize = false;
            this.statusStripMessage.Name = "statusStripMessage";
            this.statusStripMessage.Size = new System.Drawing.Size(398, 19);
            this.statusStripMessage.Text = "statusStripMessage";
            this.statusStripMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.statusStripMessage.Click += new System.EventHandler(this.statusStripMessage_Click);
            // 
            // statusStripLastLoad
            // 
            this.statusStripLastLoad.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.statusStripLastLoad.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenInner;
            this.statusStripLastLoad.Name = "statusStripLastLoad";
            this.statusStripLastLoad.Size = new System.Drawing.Size(358, 19);
            this.statusStripLastLoad.Spring = true;
            this.statusStripLastLoad.Text = "statusStripLastLoad";
            this.statusStripLastLoad.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // statusStripUnsavedChanges
            // 
            this.statusStripUnsavedChanges.AutoSize = false;
            this.statusStripUnsavedChanges.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.statusStripUnsavedChanges.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenInner;
            this.statusStripUnsavedChanges.Name = "statusStripUnsavedChanges";
            this.statusStripUnsavedChanges.Size = new System.Drawing.Size(105, 19);
            this.statusStripUnsavedChanges.Text = "Default";
            this.statusStripUnsavedChanges.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // advTreeChips
            // 
            this.advTreeChips.AllowDrop = true;
            this.advTreeChips.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            // 
            // 
            // 
            this.advTreeChips.BackgroundStyle.Class = "TreeBorderKey";
            this.advTreeChips.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            // columns
            this.advTreeChips.Columns.Add(this.columnHeaderChipName);
            this.advTreeChips.Columns.Add(this.columnHeaderChipVersion);
            this.advTreeChips.Columns.Add(this.columnHeaderChipDate);
            this.advTreeChips.Columns.Add(this.columnHeaderChipDescription);
            this.advTreeChips.Enabled = false;
            this.advTreeChips.HotTracking = true;
            this.advTreeChips.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F";
            this.advTreeChips.Location = new System.Drawing.Point(0, 0);
            this.advTreeChips.Name = "advTreeChips";
            this.advTreeChips.NodeStyle = this.elementStyleNormal;
            this.advTreeChips.PathSeparator = ";";
            this.advTreeChips.SelectionBoxStyle = DevComponents.AdvTree.eSelectionStyle.HighlightCells;
            this.advTreeChips.Size = new System.Drawing.Size(898, 50);
            this.advTreeChips.Styles.Add(this.elementStyleNormal);
            this.advTreeChips.TabIndex = 34;
            this.advTreeChips.SelectedIndexChanged += new System.EventHandler(this.advTreeChips_SelectedIndexChanged);
            this.advTreeChips.DoubleClick += new System.EventHandler(this.advTreeChips_DoubleClick);
            // 
            // columnHeaderChipName
            // 
            this.columnHeaderChipName.ColumnName = "Name";
            this.columnHeaderChipName.Editable = false;
            this.columnHeaderChipName.Image = global::TELDEDOR.HostTools.ConfigApp.Properties.Resources.filter;
            this.columnHeaderChipName.ImageAlignment = DevComponents.AdvTree.eColumnImageAlignment.Right;
            this.columnHeaderChipName.Name = "columnHeaderChipName";
            this.columnHeaderChipName.SortDirection = DevComponents.AdvTree.eSortDirection.Descending;
            this.columnHeaderChipName.SortingEnabled = false;
            this.columnHeaderChipName.Text = "Chip Name";
            this.columnHeaderChipName.Width.Absolute = 150;
            this.columnHeaderChipName.Click += new System.EventHandler(this.columnHeaderXxxx_Click);
            // 
            // columnHeaderChipVersion
            // 
            this.columnHeaderChipVersion.ColumnName = "Version";
            this.columnHeaderChipVersion.Editable = false;
            this.columnHeaderChipVersion.Image = global::TELDEDOR.HostTools.ConfigApp.Properties.Resources.filter;
            this.columnHeaderChipVersion.ImageAlignment = DevComponents.AdvTree.eColumnImageAlignment.Right;
            this.columnHeaderChipVersion.Name = "columnHeaderChipVersion";
            this.columnHeaderChipVersion.SortingEnabled = false;
            this.columnHeaderChipVersion.Text = "Version";
            this.columnHeaderChipVersion.Width.Absolute = 150;
            this.columnHeaderChipVersion.Click += new System.EventHandler(this.columnHeaderXxxx_Click);
            // 
            // columnHeaderChipDate
            // 
            this.columnHeaderChipDate.ColumnName = "DateReleased";
            this.columnHeaderChipDate.Editable = false;
            this.columnHeaderChipDate.Image = global::TELDEDOR.HostTools.ConfigApp.Properties.Resources.filter;
            this.columnHeaderChipDate.ImageAlignment = DevComponents.AdvTree.eColumnImageAlignment.Right;
            this.columnHeaderChipDate.Name = "columnHeaderChipDate";
            this.columnHeaderChipDate.SortingEnabled = false;
            this.columnHeaderChipDate.Text = "Release Date";
            this.columnHeaderChipDate.Width.Absolute = 150;
            this.columnHeaderChipDate.Click += new System.EventHandler(this.columnHeaderXxxx_Click);
            // 
            // columnHeaderChipDescription
            // 
            this.columnHeaderChipDescription.ColumnName = "Description";
            this.columnHeaderChipDescription.Editable = false;
            this.columnHeaderChipDescription.Image = global::TELDEDOR.HostTools.ConfigApp.Properties.Resources.filter;
            this.columnHeaderChipDescription.ImageAlignment = DevComponents.AdvTree.eColumnImageAlignment.Right;
            this.columnHeaderChipDescription.Name = "columnHeaderChipDescription";
            this.columnHeaderChipDescription.SortingEnabled = false;
            this.columnHeaderChipDescription.StretchToFill = true;
            this.columnHeaderChipDescription.Text = "Description";
            this.columnHeaderChipDescription.Width.Absolute = 150;
            this.columnHeaderChipDescription.Click += new System.EventHandler(this.columnHeaderXxxx_Click);
            // 
            // panelSubsystemEditor
            // 
            this.panelSubsystemEditor.BackColor = System.Drawing.SystemColors.Control;
            this.panelSubsystemEditor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panelSubsystemEditor.Controls.Add(this.splitContainerSubsystems);
            this.panelSubsystemEditor.Location = new System.Drawing.Point(4, 228);
            this.panelSubsystemEditor.Name = "panelSubsystemEditor";
            this.panelSubsystemEditor.Size = new System.Drawing.Size(900, 375);
            this.panelSubsystemEditor.TabIndex = 35;
            this.panelSubsystemEditor.Visible = false;
            // 
            // styleManager1
            // 
            this.styleManager1.ManagerStyle = DevComponents.DotNetBar.eStyle.Windows7Blue;
            this.styleManager1.MetroColorParameters = new DevComponents.DotNetBar.Metro.ColorTables.MetroColorGeneratorParameters(System.Drawing.Color.White, System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(163)))), ((int)(((byte)(26))))));
            // 
            // panelChipSelector
            // 
            this.panelChipSelector.BackColor = System.Drawing.SystemColors.Control;
            this.panelChipSelector.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panelChipSelector.Controls.Add(this.buttonSelectChip);
            this.panelChipSelector.Controls.Add(this.advTreeChips);
            this.panelChipSelector.Location = new System.Drawing.Point(4, 52);
            this.panelChipSelector.Name = "panelChipSelector";
            this.panelChipSelector.Size = new System.Drawing.Size(900, 87);
            this.panelChipSelector.TabIndex = 33;
            // 
            // buttonSelectChip
            // 
            this.buttonSelectChip.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
            this.buttonSelectChip.Enabled = false;
            this.buttonSelectChip.Location = new System.Drawing.Point(412, 56);
            this.buttonSelectChip.Name = "buttonSelectChip";
            this.buttonSelectChip.Size = new System.Drawing.Size(75, 23);
            this.buttonSelectChip.TabIndex = 35;
            this.buttonSelectChip.Text = "Select";
            this.buttonSelectChip.UseVisualStyleBackColor = true;
            this.buttonSelectChip.Click += new System.EventHandler(this.buttonSelectChip_Click);
            this.AcceptButton = this.buttonSelectChip;
            // 
            // ConfigAppUI
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.ClientSize = new System.Drawing.Size(907, 635);
            this.Controls.Add(this.panelChipSelector);
            this.Controls.Add(this.panelSubsystemEditor);
            this.Controls.Add(this.statusStrip1);
            this.Controls.Add(this.toolStripContainer1);
            this.Controls.Add(this.menuStrip1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.KeyPreview = true;
            this.MinimumSize = new System.Drawing.Size(800, 600);
            this.Name = "ConfigAppUI";
            this.StartPosition = System.Windows.Forms.FormStartPosition.WindowsDefaultBounds;
            this.Text = "Configuration Application";
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            this.toolStripContainer1.TopToolStripPanel.ResumeLayout(false);
            this.toolStripContainer1.TopToolStripPanel.PerformLayout();
            this.toolStripContainer1.ResumeLayout(false);
            this.toolStripContainer1.PerformLayout();
            this.toolStripFilter.ResumeLayout(false);
            this.toolStripFilter.PerformLayout();
            this.splitContainerSubsystems.Panel1.ResumeLayout(false);
            this.splitContainerSubsystems.Panel2.ResumeLayout(false);
            this.splitContainerSubsystems.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.advTreeKeys)).EndInit();
            this.splitContainerMetadataKeyEditor.Panel1.ResumeLayout(false);
            this.splitContainerMetadataKeyEditor.Panel2.ResumeLayout(false);
            this.splitContainerMetadataKeyEditor.ResumeLayout(false);
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.advTreeChips)).EndInit();
            this.panelSubsystemEditor.ResumeLayout(false);
            this.panelChipSelector.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
