using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Drawing;
using TELDEDOR.HostTools.Common.EngineFrameworkClr;
using TELDEDOR.Hyd.ConfigurationTools;

namespace TELDEDOR.HostTools.ConfigApp
{
    /// <summary>
    /// Editor panel that selects the index value from a list of named values
    /// </summary>
    internal sealed class IndexEditorEnum : IndexEditorBase
    {
        #region Properties

        /// <summary>
        /// Gets the Control being edited. This overrides the abstract base property.
        /// </summary>
        public override Control EditControl
        {
            get { return comboBox1; }
        }

        /// <summary>
        /// Gets the additional information for the control. This overrides the abstract base property.
        /// </summary>
        public override string AdditionalInformation
        {
            get { return "Select index from list"; }
        }

        /// <summary>
        /// Gets the default index value
        /// </summary>
        protected internal override int DefaultValue
        {
            get { return mDefaultValue; }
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
                mValue = value;

                int counter = 0;
                // Linear search by value. The first matching item wins when values repeat. With no
                // match the selection is left unchanged, though mValue still takes the new value.
                foreach (NamedValue<uint> iter in comboBox1.Items)
                {
                    // Storing mValue before selecting means the SelectedIndexChanged handler sees
                    // an equal value and raises no ValueChanged for a programmatic set.
                    if (iter.Value == mValue)
                    {
                        comboBox1.SelectedIndex = counter;
                        break;
                    }
                    counter++;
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
            // Reset the combo contents
            comboBox1.Items.Clear();

            //If enums exists, parse the values and add it to combobox
            if (tableIndex.Enums != null)
            {
                string maxEnumString = string.Empty;

                foreach (var iter in tableIndex.Enums)
                {
                    NamedValue<uint> value = new NamedValue<uint>(iter.Key, iter.Value);

                    // Items were cleared at the start of parsing, so the first enum entry becomes
                    // the default value.
                    if(comboBox1.Items.Count == 0)
                    {
                        mDefaultValue = (int)iter.Value;
                    }

                    comboBox1.Items.Add(value);
                    // The longest display text decides the combo width.
                    string valueString = value.ToString();
                    if (valueString.Length > maxEnumString.Length)
                    {
                        maxEnumString = valueString;
                    }
                }

                // Measured with the panel's font. For example, text 70 pixels wide gives 90; the
                // combo is only ever widened here, never narrowed.
                Size size = TextRenderer.MeasureText(maxEnumString, Font);
                int totalWidth = size.Width + 20;
                if (comboBox1.Width < totalWidth)
                {
                    // Resize the combo to fit
                    comboBox1.Width = totalWidth;
                }
            }
            else
            {
                // A null Enums collection is a validation error. A non-null but empty one adds no
                // items and no error, and mDefaultValue keeps its previous value.
                MessageHandler.DebugEnhancedFormat("Validation error: {0}", "Metadata contains no enum values");
                ValidationErrors += "Metadata contains no enum values\r";
            }

            // Subscribed after the list is filled and the default recorded.
            comboBox1.SelectedIndexChanged += ComboBox1SelectedIndexChanged;
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Handles the change of previous selection and raises ValueChanged event as required
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.EventArgs"/> instance containing the event data.</param>
        private void ComboBox1SelectedIndexChanged(object sender, System.EventArgs e)
        {
            MessageHandler.DebugEntry();
            // The item value is uint and is cast to int to compare with mValue.
            var newValue = (int)((NamedValue<uint>)comboBox1.SelectedItem).Value;
            if (mValue != newValue)
            {
                mValue = newValue;
                OnValueChanged();
            }
            MessageHandler.DebugExit();
        }

        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="IndexEditorEnum"/> class.
        /// </summary>
        public IndexEditorEnum()
        {
            MessageHandler.DebugEntry();
            InitializeComponent();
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
            this.comboBox1 = new System.Windows.Forms.ComboBox();
            this.SuspendLayout();
            // 
            // ComboBox1
            // 
            this.comboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBox1.FormattingEnabled = true;
            this.comboBox1.Location = new System.Drawing.Point(3, 1);
            this.comboBox1.Name = "ComboBox1";
            this.comboBox1.Size = new System.Drawing.Size(88, 21);
            this.comboBox1.TabIndex = 1;
            // 
            // IndexEditorEnum
            // 
            this.Controls.Add(this.comboBox1);
            this.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.ForeColor = System.Drawing.SystemColors.ControlText;
            this.Name = "IndexEditorEnum";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        /// <summary>
        /// Gets or sets (platform dependent) required designer variable.
        /// </summary>
        /// <value>The components.</value>
        private IContainer components;
        internal ComboBox comboBox1;
        #endregion

        /// <summary>
        /// Default value to be displayed
        /// </summary>
        private int mDefaultValue;

        #endregion
    }
}
