/*
 * Lets the user edit an EEPROM size exponent and an I2C mask in two spin boxes, which the
 * properties expose as ints. Changing the exponent refreshes a label that shows the byte count.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Windows.Forms;


namespace TELDEDOR.HostTools.ConfigApp
{
    /// <summary>
    /// Dialog that asks for the EEPROM settings used when writing keys to an EEPROM chip: the size
    /// exponent (the EEPROM holds 2 to that power bytes) and the I2C address mask. The caller
    /// checks the values and shows the dialog again while they are wrong.
    /// </summary>
    public class EepromSettingsDialog : Form
    {
        #region Properties

        /// <summary>
        /// The designer limits this to 0..31, and NumericUpDown throws ArgumentOutOfRangeException
        /// if a value outside that range is assigned.
        /// </summary>
        public int HydEepromSizeExp
        {
            get { return (int)numericSizeExp.Value; }
            // Assigning a different value fires ValueChanged, so the byte label follows.
            set { numericSizeExp.Value = value; }
        }

        /// <summary>
        /// The designer limits this to 0..255, and assigning a value beyond that throws.
        /// </summary>
        public int HydEepromI2cMask
        {
            get { return (int)numericI2cMask.Value; }
            set { numericI2cMask.Value = value; }
        }

        #endregion Properties

        #region Constructor

        public EepromSettingsDialog()
        {
            InitializeComponent();
        }

        #endregion Constructor

        #region GUI event handlers

        private void numericSizeExp_ValueChanged(object sender, EventArgs e)
        {
            // Shows 2 to the exponent, so 10 gives "= 1024 bytes". At 31 the shift would give
            // int.MinValue, so the label is blanked instead.
            labelSizeBytes.Text = HydEepromSizeExp < 31
                ? string.Format(CultureInfo.CurrentCulture, "= {0} bytes", 1 << HydEepromSizeExp)
                : string.Empty;
        }

        #endregion GUI event handlers

        #region Designer

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.labelSizeExp = new Label();
            this.numericSizeExp = new NumericUpDown();
            this.labelSizeBytes = new Label();
            this.labelI2cMask = new Label();
            this.numericI2cMask = new NumericUpDown();
            this.buttonOK = new Button();
            this.buttonCancel = new Button();
            this.SuspendLayout();
            // 
            // labelSizeExp
            // 
            this.labelSizeExp.AutoSize = true;
            this.labelSizeExp.Location = new System.Drawing.Point(12, 15);
            this.labelSizeExp.Name = "labelSizeExp";
            this.labelSizeExp.Text = "EEPROM size exponent:";
            // 
            // numericSizeExp
            // 
            this.numericSizeExp.Location = new System.Drawing.Point(150, 12);
            this.numericSizeExp.Maximum = 31;
            this.numericSizeExp.Name = "numericSizeExp";
            this.numericSizeExp.Size = new System.Drawing.Size(50, 20);
            this.numericSizeExp.TabIndex = 0;
            this.numericSizeExp.ValueChanged += new EventHandler(this.numericSizeExp_ValueChanged);
            // 
            // labelSizeBytes
            // 
            this.labelSizeBytes.AutoSize = true;
            this.labelSizeBytes.Location = new System.Drawing.Point(206, 15);
            this.labelSizeBytes.Name = "labelSizeBytes";
            this.labelSizeBytes.Text = "= 1 bytes";
            // 
            // labelI2cMask
            // 
            this.labelI2cMask.AutoSize = true;
            this.labelI2cMask.Location = new System.Drawing.Point(12, 43);
            this.labelI2cMask.Name = "labelI2cMask";
            this.labelI2cMask.Text = "EEPROM I2C mask:";
            // 
            // numericI2cMask
            // 
            this.numericI2cMask.Location = new System.Drawing.Point(150, 40);
            this.numericI2cMask.Maximum = 255;
            this.numericI2cMask.Name = "numericI2cMask";
            this.numericI2cMask.Size = new System.Drawing.Size(50, 20);
            this.numericI2cMask.TabIndex = 1;
            // 
            // buttonOK
            // 
            this.buttonOK.DialogResult = DialogResult.OK;
            this.buttonOK.Location = new System.Drawing.Point(124, 76);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(75, 23);
            this.buttonOK.TabIndex = 2;
            this.buttonOK.Text = "OK";
            // 
            // buttonCancel
            // 
            this.buttonCancel.DialogResult = DialogResult.Cancel;
            this.buttonCancel.Location = new System.Drawing.Point(205, 76);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(75, 23);
            this.buttonCancel.TabIndex = 3;
            this.buttonCancel.Text = "Cancel";
            // 
            // EepromSettingsDialog
            // 
            this.AcceptButton = this.buttonOK;
            this.CancelButton = this.buttonCancel;
            this.ClientSize = new System.Drawing.Size(294, 111);
            this.Controls.Add(this.labelSizeExp);
            this.Controls.Add(this.numericSizeExp);
            this.Controls.Add(this.labelSizeBytes);
            this.Controls.Add(this.labelI2cMask);
            this.Controls.Add(this.numericI2cMask);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.buttonCancel);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "EepromSettingsDialog";
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "EEPROM Settings";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private IContainer components;
        private Label labelSizeExp;
        private NumericUpDown numericSizeExp;
        private Label labelSizeBytes;
        private Label labelI2cMask;
        private NumericUpDown numericI2cMask;
        private Button buttonOK;
        private Button buttonCancel;

        #endregion Designer
    }
}
