using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Globalization;
using TELDEDOR.HostTools.Common.EngineFrameworkClr;
using TELDEDOR.Hyd.ConfigurationTools;

namespace TELDEDOR.HostTools.ConfigApp
{
    /// <summary>
    /// Editor panel for an integer index value within a specified range
    /// </summary>
    internal sealed class IndexEditorInt : IndexEditorBase
    {
        #region Properties

        /// <summary>
        /// Gets the Control being edited. This overrides the abstract base property.
        /// </summary>
        public override Control EditControl
        {
            get { return numberUpDown1; }
        }

        /// <summary>
        /// Gets the additional information for the control. This overrides the abstract base property.
        /// </summary>
        public override string AdditionalInformation
        {
            // For example, "Valid range for index is 0 .. 255".
            get { return string.Format(CultureInfo.InvariantCulture, "Valid range for index is {0} .. {1}", mMinimumValue, mMaximumValue); }
        }

        /// <summary>
        /// Gets the default index value
        /// </summary>
        protected internal override int DefaultValue
        {
            // The lowest allowed index serves as the default.
            get { return mMinimumValue; }
        }

        /// <summary>
        /// Defines the Index Value with the properties from TableIndex Metadata
        /// </summary>
        protected internal override int Value
        {
            get { return mValue; }
            set
            {
                MessageHandler.DebugEntry();
                try
                {
                    // mValue is not set here; it follows through NumericUpDown1ValueChanged when
                    // the control's value changes.
                    numberUpDown1.Value = value;
                }
                catch (Exception ex)
                {
                    // Any exception the control raises is shown as an error icon with its message
                    // instead of propagating to the caller.
                    SetError(numberUpDown1, ex.Message);
                }
                MessageHandler.DebugExit();
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Parses the metadata of the table index
        /// </summary>
        /// <param name="tableIndex">The table index to be parsed</param>
        protected internal override void ParseMetadata(TableIndex tableIndex)
        {
            MessageHandler.DebugEntry();
            // Metadata limits must fall within 0..255, the same range the designer gives the
            // control.
            long minPermissibleValue = 0;

            // Range violations are only collected as messages; the metadata limits are still
            // applied to the control below.
            mMinimumValue = (int)tableIndex.Min;
            if (mMinimumValue < minPermissibleValue)
            {
                string error = string.Format(CultureInfo.InvariantCulture, "Minimum value ({0}) < minimum permissible value for index ({1}).", mMinimumValue, minPermissibleValue);
                MessageHandler.DebugEnhancedFormat("Validation error: {0}", error);
                ValidationErrors += error + "\r";
            }

            long maxPermissibleValue = 255;
            mMaximumValue = (int)tableIndex.Max;
            if (mMaximumValue > maxPermissibleValue)
            {
                string error = string.Format(CultureInfo.InvariantCulture, "Maximum value ({0}) > maximum permissible value for index ({1}).", mMaximumValue, maxPermissibleValue);
                MessageHandler.DebugEnhancedFormat("Validation error: {0}", error);
                ValidationErrors += error + "\r";
            }

            // The control's range is replaced by the metadata range, so the designer's 0..255
            // applies only before parsing.
            numberUpDown1.Minimum = mMinimumValue;
            numberUpDown1.Maximum = mMaximumValue;
            numberUpDown1.ValueChanged += NumericUpDown1ValueChanged;
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Handles the change of previous selection and raises ValueChanged event as required
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void NumericUpDown1ValueChanged(object sender, EventArgs e)
        {
            MessageHandler.DebugEntry();
            // Comparing with mValue keeps a programmatic set that already stored the value from
            // raising ValueChanged again.
            var newValue = (int)numberUpDown1.Value;
            if (mValue != newValue)
            {
                mValue = newValue;
                OnValueChanged();
            }
            MessageHandler.DebugExit();
        }
        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="IndexEditorInt"/> class.
        /// </summary>
        public IndexEditorInt()
        {
            MessageHandler.DebugEntry();
            InitializeComponent();

            numberUpDown1.FieldWidth = 8;
            MessageHandler.DebugExit();
        }

        #region Class object methods

        #region Designer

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

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.numberUpDown1 = new Common.Controls.NumberUpDown();
            ((System.ComponentModel.ISupportInitialize)(this.numberUpDown1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this)).BeginInit();
            this.SuspendLayout();
            // 
            // numberUpDown1
            // 
            this.numberUpDown1.BackColor = System.Drawing.SystemColors.Window;
            this.numberUpDown1.Cursor = System.Windows.Forms.Cursors.IBeam;
            this.numberUpDown1.FieldWidth = 8;
            this.numberUpDown1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.numberUpDown1.ForeColor = System.Drawing.SystemColors.WindowText;
            this.numberUpDown1.Increment = ((ulong)(1));
            this.numberUpDown1.Location = new System.Drawing.Point(3, 1);
            this.numberUpDown1.Maximum = new decimal(new int[] {
            255,
            0,
            0,
            0});
            this.numberUpDown1.Minimum = new decimal(new int[] {
            0,
            0,
            0,
            0});
            this.numberUpDown1.Name = "numberUpDown1";
            this.numberUpDown1.Size = new System.Drawing.Size(47, 20);
            this.numberUpDown1.TabIndex = 2;
            this.numberUpDown1.Text = "255";
            this.numberUpDown1.TextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            this.numberUpDown1.Value = new decimal(new int[] {
            255,
            0,
            0,
            0});
            // 
            // IndexEditorInt
            // 
            this.Controls.Add(this.numberUpDown1);
            this.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.ForeColor = System.Drawing.SystemColors.ControlText;
            this.Name = "IndexEditorInt";
            ((System.ComponentModel.ISupportInitialize)(this.numberUpDown1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        /// <summary>
        /// Gets or sets (platform dependent) required designer variable.
        /// </summary>
        /// <value>The components.</value>
        private IContainer components;
        internal Common.Controls.NumberUpDown numberUpDown1;
        #endregion

        /// <summary>
        /// Minimum index value
        /// </summary>
        private int mMinimumValue;

        /// <summary>
        /// Maximum index value
        /// </summary>
        private int mMaximumValue;

        #endregion
    }
}
