namespace TELDEDOR.HostTools.NvsApp
{
    partial class NvsOptionsDialog
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NvsOptionsDialog));
            this.groupFlashPio = new System.Windows.Forms.GroupBox();
            this.checkBoxApplyFlashPio = new System.Windows.Forms.CheckBox();
            this.numericPioMiso = new System.Windows.Forms.NumericUpDown();
            this.labelPioMiso = new System.Windows.Forms.Label();
            this.numericPioClock = new System.Windows.Forms.NumericUpDown();
            this.labelPioClock = new System.Windows.Forms.Label();
            this.groupE2Pio = new System.Windows.Forms.GroupBox();
            this.checkBoxApplyE2Pio = new System.Windows.Forms.CheckBox();
            this.numericPioWp = new System.Windows.Forms.NumericUpDown();
            this.labelPioWp = new System.Windows.Forms.Label();
            this.numericPioScl = new System.Windows.Forms.NumericUpDown();
            this.labelPioScl = new System.Windows.Forms.Label();
            this.numericPioSda = new System.Windows.Forms.NumericUpDown();
            this.labelPioSda = new System.Windows.Forms.Label();
            this.groupDeviceId = new System.Windows.Forms.GroupBox();
            this.checkBoxApplyDeviceId = new System.Windows.Forms.CheckBox();
            this.numericChipSelect = new System.Windows.Forms.NumericUpDown();
            this.labelChipSelect = new System.Windows.Forms.Label();
            this.numericSubsystem = new System.Windows.Forms.NumericUpDown();
            this.labelSubsystem = new System.Windows.Forms.Label();
            this.buttonOK = new System.Windows.Forms.Button();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.groupBurnSettings = new System.Windows.Forms.GroupBox();
            this.checkBoxNoCheckBeforeBurn = new System.Windows.Forms.CheckBox();
            this.checkBoxNoVerify = new System.Windows.Forms.CheckBox();
            this.groupExcludeSettings = new System.Windows.Forms.GroupBox();
            this.dataGridExclusions = new System.Windows.Forms.DataGridView();
            this.columnEnable = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.columnName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.columnStartAddr = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.columnLength = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.groupFlashPio.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericPioMiso)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericPioClock)).BeginInit();
            this.groupE2Pio.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericPioWp)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericPioScl)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericPioSda)).BeginInit();
            this.groupDeviceId.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericChipSelect)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericSubsystem)).BeginInit();
            this.groupBurnSettings.SuspendLayout();
            this.groupExcludeSettings.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridExclusions)).BeginInit();
            this.SuspendLayout();
            // 
            // groupFlashPio
            // 
            this.groupFlashPio.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupFlashPio.Controls.Add(this.checkBoxApplyFlashPio);
            this.groupFlashPio.Controls.Add(this.numericPioMiso);
            this.groupFlashPio.Controls.Add(this.labelPioMiso);
            this.groupFlashPio.Controls.Add(this.numericPioClock);
            this.groupFlashPio.Controls.Add(this.labelPioClock);
            this.groupFlashPio.Location = new System.Drawing.Point(13, 13);
            this.groupFlashPio.Name = "groupFlashPio";
            this.groupFlashPio.Size = new System.Drawing.Size(403, 83);
            this.groupFlashPio.TabIndex = 0;
            this.groupFlashPio.TabStop = false;
            this.groupFlashPio.Text = "Flash PIO Settings";
            // 
            // checkBoxApplyFlashPio
            // 
            this.checkBoxApplyFlashPio.AutoSize = true;
            this.checkBoxApplyFlashPio.Location = new System.Drawing.Point(7, 20);
            this.checkBoxApplyFlashPio.Name = "checkBoxApplyFlashPio";
            this.checkBoxApplyFlashPio.Size = new System.Drawing.Size(142, 17);
            this.checkBoxApplyFlashPio.TabIndex = 0;
            this.checkBoxApplyFlashPio.Text = "Apply Flash PIO Settings";
            this.checkBoxApplyFlashPio.UseVisualStyleBackColor = true;
            this.checkBoxApplyFlashPio.CheckedChanged += new System.EventHandler(this.checkBoxApplyFlashPio_CheckedChanged);
            // 
            // numericPioMiso
            // 
            this.numericPioMiso.Location = new System.Drawing.Point(203, 51);
            this.numericPioMiso.Maximum = new decimal(new int[] {
            63,
            0,
            0,
            0});
            this.numericPioMiso.Name = "numericPioMiso";
            this.numericPioMiso.Size = new System.Drawing.Size(49, 20);
            this.numericPioMiso.TabIndex = 4;
            // 
            // labelPioMiso
            // 
            this.labelPioMiso.AutoSize = true;
            this.labelPioMiso.Location = new System.Drawing.Point(166, 53);
            this.labelPioMiso.Name = "labelPioMiso";
            this.labelPioMiso.Size = new System.Drawing.Size(34, 13);
            this.labelPioMiso.TabIndex = 3;
            this.labelPioMiso.Text = "MISO";
            // 
            // numericPioClock
            // 
            this.numericPioClock.Location = new System.Drawing.Point(78, 51);
            this.numericPioClock.Maximum = new decimal(new int[] {
            63,
            0,
            0,
            0});
            this.numericPioClock.Name = "numericPioClock";
            this.numericPioClock.Size = new System.Drawing.Size(49, 20);
            this.numericPioClock.TabIndex = 2;
            // 
            // labelPioClock
            // 
            this.labelPioClock.AutoSize = true;
            this.labelPioClock.Location = new System.Drawing.Point(33, 53);
            this.labelPioClock.Name = "labelPioClock";
            this.labelPioClock.Size = new System.Drawing.Size(42, 13);
            this.labelPioClock.TabIndex = 1;
            this.labelPioClock.Text = "CLOCK";
            // 
            // groupE2Pio
            // 
            this.groupE2Pio.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupE2Pio.Controls.Add(this.checkBoxApplyE2Pio);
            this.groupE2Pio.Controls.Add(this.numericPioWp);
            this.groupE2Pio.Controls.Add(this.labelPioWp);
            this.groupE2Pio.Controls.Add(this.numericPioScl);
            this.groupE2Pio.Controls.Add(this.labelPioScl);
            this.groupE2Pio.Controls.Add(this.numericPioSda);
            this.groupE2Pio.Controls.Add(this.labelPioSda);
            this.groupE2Pio.Location = new System.Drawing.Point(13, 113);
            this.groupE2Pio.Name = "groupE2Pio";
            this.groupE2Pio.Size = new System.Drawing.Size(403, 83);
            this.groupE2Pio.TabIndex = 1;
            this.groupE2Pio.TabStop = false;
            this.groupE2Pio.Text = "E2 PIO Settings";
            // 
            // checkBoxApplyE2Pio
            // 
            this.checkBoxApplyE2Pio.AutoSize = true;
            this.checkBoxApplyE2Pio.Location = new System.Drawing.Point(7, 20);
            this.checkBoxApplyE2Pio.Name = "checkBoxApplyE2Pio";
            this.checkBoxApplyE2Pio.Size = new System.Drawing.Size(130, 17);
            this.checkBoxApplyE2Pio.TabIndex = 0;
            this.checkBoxApplyE2Pio.Text = "Apply E2 PIO Settings";
            this.checkBoxApplyE2Pio.UseVisualStyleBackColor = true;
            this.checkBoxApplyE2Pio.CheckedChanged += new System.EventHandler(this.checkBoxApplyE2Pio_CheckedChanged);
            // 
            // numericPioWp
            // 
            this.numericPioWp.Location = new System.Drawing.Point(327, 51);
            this.numericPioWp.Maximum = new decimal(new int[] {
            63,
            0,
            0,
            0});
            this.numericPioWp.Name = "numericPioWp";
            this.numericPioWp.Size = new System.Drawing.Size(49, 20);
            this.numericPioWp.TabIndex = 6;
            // 
            // labelPioWp
            // 
            this.labelPioWp.AutoSize = true;
            this.labelPioWp.Location = new System.Drawing.Point(280, 53);
            this.labelPioWp.Name = "labelPioWp";
            this.labelPioWp.Size = new System.Drawing.Size(44, 13);
            this.labelPioWp.TabIndex = 5;
            this.labelPioWp.Text = "I2C WP";
            // 
            // numericPioScl
            // 
            this.numericPioScl.Location = new System.Drawing.Point(203, 51);
            this.numericPioScl.Maximum = new decimal(new int[] {
            63,
            0,
            0,
            0});
            this.numericPioScl.Name = "numericPioScl";
            this.numericPioScl.Size = new System.Drawing.Size(49, 20);
            this.numericPioScl.TabIndex = 4;
            // 
            // labelPioScl
            // 
            this.labelPioScl.AutoSize = true;
            this.labelPioScl.Location = new System.Drawing.Point(154, 53);
            this.labelPioScl.Name = "labelPioScl";
            this.labelPioScl.Size = new System.Drawing.Size(46, 13);
            this.labelPioScl.TabIndex = 3;
            this.labelPioScl.Text = "I2C SCL";
            // 
            // numericPioSda
            // 
            this.numericPioSda.Location = new System.Drawing.Point(78, 51);
            this.numericPioSda.Maximum = new decimal(new int[] {
            63,
            0,
            0,
            0});
            this.numericPioSda.Name = "numericPioSda";
            this.numericPioSda.Size = new System.Drawing.Size(49, 20);
            this.numericPioSda.TabIndex = 2;
            // 
            // labelPioSda
            // 
            this.labelPioSda.AutoSize = true;
            this.labelPioSda.Location = new System.Drawing.Point(27, 53);
            this.labelPioSda.Name = "labelPioSda";
            this.labelPioSda.Size = new System.Drawing.Size(48, 13);
            this.labelPioSda.TabIndex = 1;
            this.labelPioSda.Text = "I2C SDA";
            // 
            // groupDeviceId
            // 
            this.groupDeviceId.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupDeviceId.Controls.Add(this.checkBoxApplyDeviceId);
            this.groupDeviceId.Controls.Add(this.numericChipSelect);
            this.groupDeviceId.Controls.Add(this.labelChipSelect);
            this.groupDeviceId.Controls.Add(this.numericSubsystem);
            this.groupDeviceId.Controls.Add(this.labelSubsystem);
            this.groupDeviceId.Location = new System.Drawing.Point(13, 213);
            this.groupDeviceId.Name = "groupDeviceId";
            this.groupDeviceId.Size = new System.Drawing.Size(403, 83);
            this.groupDeviceId.TabIndex = 2;
            this.groupDeviceId.TabStop = false;
            this.groupDeviceId.Text = "Device Id Settings";
            // 
            // checkBoxApplyDeviceId
            // 
            this.checkBoxApplyDeviceId.AutoSize = true;
            this.checkBoxApplyDeviceId.Location = new System.Drawing.Point(7, 20);
            this.checkBoxApplyDeviceId.Name = "checkBoxApplyDeviceId";
            this.checkBoxApplyDeviceId.Size = new System.Drawing.Size(142, 17);
            this.checkBoxApplyDeviceId.TabIndex = 0;
            this.checkBoxApplyDeviceId.Text = "Apply Device Id Settings";
            this.checkBoxApplyDeviceId.UseVisualStyleBackColor = true;
            this.checkBoxApplyDeviceId.CheckedChanged += new System.EventHandler(this.checkBoxApplyDeviceId_CheckedChanged);
            // 
            // numericChipSelect
            // 
            this.numericChipSelect.Location = new System.Drawing.Point(203, 51);
            this.numericChipSelect.Maximum = new decimal(new int[] {
            15,
            0,
            0,
            0});
            this.numericChipSelect.Name = "numericChipSelect";
            this.numericChipSelect.Size = new System.Drawing.Size(49, 20);
            this.numericChipSelect.TabIndex = 4;
            // 
            // labelChipSelect
            // 
            this.labelChipSelect.AutoSize = true;
            this.labelChipSelect.Location = new System.Drawing.Point(139, 53);
            this.labelChipSelect.Name = "labelChipSelect";
            this.labelChipSelect.Size = new System.Drawing.Size(61, 13);
            this.labelChipSelect.TabIndex = 3;
            this.labelChipSelect.Text = "Chip Select";
            // 
            // numericSubsystem
            // 
            this.numericSubsystem.Location = new System.Drawing.Point(78, 51);
            this.numericSubsystem.Maximum = new decimal(new int[] {
            15,
            0,
            0,
            0});
            this.numericSubsystem.Name = "numericSubsystem";
            this.numericSubsystem.Size = new System.Drawing.Size(49, 20);
            this.numericSubsystem.TabIndex = 2;
            // 
            // labelSubsystem
            // 
            this.labelSubsystem.AutoSize = true;
            this.labelSubsystem.Location = new System.Drawing.Point(17, 53);
            this.labelSubsystem.Name = "labelSubsystem";
            this.labelSubsystem.Size = new System.Drawing.Size(58, 13);
            this.labelSubsystem.TabIndex = 1;
            this.labelSubsystem.Text = "Subsystem";
            // 
            // buttonOK
            // 
            this.buttonOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonOK.Location = new System.Drawing.Point(255, 540);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(75, 23);
            this.buttonOK.TabIndex = 5;
            this.buttonOK.Text = "OK";
            this.buttonOK.UseVisualStyleBackColor = true;
            this.buttonOK.Click += new System.EventHandler(this.ButtonOK_Click);
            // 
            // buttonCancel
            // 
            this.buttonCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonCancel.Location = new System.Drawing.Point(341, 540);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(75, 23);
            this.buttonCancel.TabIndex = 6;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.UseVisualStyleBackColor = true;
            // 
            // groupBurnSettings
            // 
            this.groupBurnSettings.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupBurnSettings.Controls.Add(this.checkBoxNoCheckBeforeBurn);
            this.groupBurnSettings.Controls.Add(this.checkBoxNoVerify);
            this.groupBurnSettings.Location = new System.Drawing.Point(13, 313);
            this.groupBurnSettings.Name = "groupBurnSettings";
            this.groupBurnSettings.Size = new System.Drawing.Size(403, 45);
            this.groupBurnSettings.TabIndex = 3;
            this.groupBurnSettings.TabStop = false;
            this.groupBurnSettings.Text = "Burn Options";
            // 
            // checkBoxNoCheckBeforeBurn
            // 
            this.checkBoxNoCheckBeforeBurn.AutoSize = true;
            this.checkBoxNoCheckBeforeBurn.Location = new System.Drawing.Point(6, 19);
            this.checkBoxNoCheckBeforeBurn.Name = "checkBoxNoCheckBeforeBurn";
            this.checkBoxNoCheckBeforeBurn.Size = new System.Drawing.Size(173, 17);
            this.checkBoxNoCheckBeforeBurn.TabIndex = 0;
            this.checkBoxNoCheckBeforeBurn.Text = "Assume Flash is already erased";
            this.checkBoxNoCheckBeforeBurn.UseVisualStyleBackColor = true;
            // 
            // checkBoxNoVerify
            // 
            this.checkBoxNoVerify.AutoSize = true;
            this.checkBoxNoVerify.Location = new System.Drawing.Point(224, 19);
            this.checkBoxNoVerify.Name = "checkBoxNoVerify";
            this.checkBoxNoVerify.Size = new System.Drawing.Size(125, 17);
            this.checkBoxNoVerify.TabIndex = 1;
            this.checkBoxNoVerify.Text = "Skip Verify after Burn";
            this.checkBoxNoVerify.UseVisualStyleBackColor = true;
            // 
            // groupExcludeSettings
            // 
            this.groupExcludeSettings.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.groupExcludeSettings.Controls.Add(this.dataGridExclusions);
            this.groupExcludeSettings.Location = new System.Drawing.Point(13, 375);
            this.groupExcludeSettings.Name = "groupExcludeSettings";
            this.groupExcludeSettings.Size = new System.Drawing.Size(403, 153);
            this.groupExcludeSettings.TabIndex = 4;
            this.groupExcludeSettings.TabStop = false;
            this.groupExcludeSettings.Text = "Region Exclusion Options (Burn and Verify)";
            // 
            // dataGridExclusions
            // 
            this.dataGridExclusions.AllowUserToAddRows = false;
            this.dataGridExclusions.AllowUserToDeleteRows = false;
            this.dataGridExclusions.AllowUserToResizeColumns = false;
            this.dataGridExclusions.AllowUserToResizeRows = false;
            this.dataGridExclusions.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGridExclusions.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.columnEnable,
            this.columnName,
            this.columnStartAddr,
            this.columnLength});
            this.dataGridExclusions.Location = new System.Drawing.Point(7, 26);
            this.dataGridExclusions.Name = "dataGridExclusions";
            this.dataGridExclusions.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.dataGridExclusions.ScrollBars = System.Windows.Forms.ScrollBars.None;
            this.dataGridExclusions.Size = new System.Drawing.Size(369, 113);
            this.dataGridExclusions.TabIndex = 0;
            this.dataGridExclusions.CellValidating += new System.Windows.Forms.DataGridViewCellValidatingEventHandler(this.dataGridExclusions_CellValidating);
            this.dataGridExclusions.RowValidating += new System.Windows.Forms.DataGridViewCellCancelEventHandler(this.dataGridExclusions_RowValidating);
            // 
            // columnEnable
            // 
            this.columnEnable.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.columnEnable.HeaderText = "Enable";
            this.columnEnable.Name = "columnEnable";
            this.columnEnable.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.columnEnable.ToolTipText = "Check to enable the region";
            this.columnEnable.Width = 46;
            // 
            // columnName
            // 
            this.columnName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.columnName.HeaderText = "Name";
            this.columnName.MaxInputLength = 10;
            this.columnName.Name = "columnName";
            this.columnName.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.columnName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.columnName.ToolTipText = "Descriptive name of region";
            this.columnName.Width = 60;
            // 
            // columnStartAddr
            // 
            this.columnStartAddr.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.columnStartAddr.HeaderText = "Start address (0x)";
            this.columnStartAddr.MaxInputLength = 8;
            this.columnStartAddr.Name = "columnStartAddr";
            this.columnStartAddr.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.columnStartAddr.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.columnStartAddr.ToolTipText = "Region offset in flash (octet address), hexadecimal, divisible by 2. Start address plus length should cover one or more complete sectors";
            this.columnStartAddr.Width = 110;
            // 
            // columnLength
            // 
            this.columnLength.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.columnLength.HeaderText = "Length (octets, 0x)";
            this.columnLength.MaxInputLength = 8;
            this.columnLength.Name = "columnLength";
            this.columnLength.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.columnLength.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            this.columnLength.ToolTipText = "Length of region in octets, non-zero hexadecimal, divisible by 2";
            this.columnLength.Width = 110;
            // 
            // NvsOptionsDialog
            // 
            this.AcceptButton = this.buttonOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.buttonCancel;
            this.ClientSize = new System.Drawing.Size(428, 575);
            this.ControlBox = false;
            this.Controls.Add(this.groupExcludeSettings);
            this.Controls.Add(this.groupBurnSettings);
            this.Controls.Add(this.buttonCancel);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.groupDeviceId);
            this.Controls.Add(this.groupE2Pio);
            this.Controls.Add(this.groupFlashPio);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "NvsOptionsDialog";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Advanced NVS Settings";
            this.Load += new System.EventHandler(this.NvsOptionsDialog_Load);
            this.groupFlashPio.ResumeLayout(false);
            this.groupFlashPio.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericPioMiso)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericPioClock)).EndInit();
            this.groupE2Pio.ResumeLayout(false);
            this.groupE2Pio.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericPioWp)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericPioScl)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericPioSda)).EndInit();
            this.groupDeviceId.ResumeLayout(false);
            this.groupDeviceId.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericChipSelect)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericSubsystem)).EndInit();
            this.groupBurnSettings.ResumeLayout(false);
            this.groupBurnSettings.PerformLayout();
            this.groupExcludeSettings.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dataGridExclusions)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.GroupBox groupFlashPio;
        private System.Windows.Forms.GroupBox groupE2Pio;
        private System.Windows.Forms.GroupBox groupDeviceId;
        private System.Windows.Forms.Button buttonOK;
        private System.Windows.Forms.Button buttonCancel;
        private System.Windows.Forms.NumericUpDown numericPioMiso;
        private System.Windows.Forms.Label labelPioMiso;
        private System.Windows.Forms.NumericUpDown numericPioClock;
        private System.Windows.Forms.Label labelPioClock;
        private System.Windows.Forms.NumericUpDown numericPioWp;
        private System.Windows.Forms.Label labelPioWp;
        private System.Windows.Forms.NumericUpDown numericPioScl;
        private System.Windows.Forms.Label labelPioScl;
        private System.Windows.Forms.NumericUpDown numericPioSda;
        private System.Windows.Forms.Label labelPioSda;
        private System.Windows.Forms.NumericUpDown numericChipSelect;
        private System.Windows.Forms.Label labelChipSelect;
        private System.Windows.Forms.NumericUpDown numericSubsystem;
        private System.Windows.Forms.Label labelSubsystem;
        private System.Windows.Forms.CheckBox checkBoxApplyFlashPio;
        private System.Windows.Forms.CheckBox checkBoxApplyE2Pio;
        private System.Windows.Forms.CheckBox checkBoxApplyDeviceId;
        private System.Windows.Forms.GroupBox groupBurnSettings;
        private System.Windows.Forms.CheckBox checkBoxNoCheckBeforeBurn;
        private System.Windows.Forms.CheckBox checkBoxNoVerify;
        private System.Windows.Forms.GroupBox groupExcludeSettings;
        private System.Windows.Forms.DataGridView dataGridExclusions;
        private System.Windows.Forms.DataGridViewCheckBoxColumn columnEnable;
        private System.Windows.Forms.DataGridViewTextBoxColumn columnName;
        private System.Windows.Forms.DataGridViewTextBoxColumn columnStartAddr;
        private System.Windows.Forms.DataGridViewTextBoxColumn columnLength;
    }
}
