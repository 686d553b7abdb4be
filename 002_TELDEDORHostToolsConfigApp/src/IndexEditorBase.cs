using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using System.Globalization;
using TELDEDOR.HostTools.Common.EngineFrameworkClr;
using TELDEDOR.Hyd.ConfigurationTools;

namespace TELDEDOR.HostTools.ConfigApp
{
    /// <summary>
    /// A base control that presents the design view for editing a TableIndex.
    /// </summary>
    [ConcreteClass(typeof(IndexEditorBase.ConcreteIndexEditorBase))]
    [TypeDescriptionProvider(typeof(GeneralConcreteClassProvider))]
    internal abstract class IndexEditorBase : Controls.EditorBase
    {
        #region Properties and accessors

        /// <summary>
        /// The default index value
        /// </summary>
        protected internal abstract int DefaultValue { get; }

        /// <summary>
        /// The value specified by the attributes from the TableIndex object
        /// </summary>
        protected internal abstract int Value { get; set; }
        #endregion

        #region Methods

        /// <summary>
        /// Extracts the meta-data for the corresponding table index object from the XML file
        /// </summary>
        /// <param name="tableIndex">The index of the table to be parsed</param>
        protected internal abstract void ParseMetadata(TableIndex tableIndex);
        #endregion

        /// <summary>
        /// Initialize editors based on the meta-data from TableIndex
        /// </summary>
        protected internal TableIndex TableIndex
        {
            // Stores the index even when null; parsing and the name label are skipped then, but
            // tab stop and resizing still run.
            set
            {
                MessageHandler.DebugEntry();

                mTableIndex = value;
                if (mTableIndex != null)
                {
                    // Cleared before ParseMetadata because derived parsers append to
                    // ValidationErrors with +=; without this, errors from an earlier index would
                    // carry over.
                    ValidationErrors = string.Empty;
                    ParseMetadata(mTableIndex);
                    SetToolTip();

                    // The error icon is set when parsing reported something; an empty result
                    // clears any icon left from an earlier index.
                    if (!string.IsNullOrEmpty(ValidationErrors))
                    {
                        SetError(EditControl, ValidationErrors);
                    }
                    else if (EditControl != null)
                    {
                        errorProvider1.SetError(EditControl, string.Empty);
                    }

                    //Added index name label at the bottom of the table editor
                    labelIndexName.Text = mTableIndex.Name;
                }

                TabStop = true;

                //Resize based on the filter state
                Size = ResizeControls();
                MessageHandler.DebugExit();
            }
        }
        private TableIndex mTableIndex;

        /// <summary>
        /// Gets or sets the space need by additional controls (label and TableView)
        /// </summary>
        protected override Size AdditionalSpaceRequired
        {
            get { return mAdditionalSpaceRequired; }

            set
            {
                MessageHandler.DebugEntry();
                mAdditionalSpaceRequired = value;
                MessageHandler.DebugExit();
            }
        }
        private Size mAdditionalSpaceRequired;

        /// <summary>
        /// Shows the visual indicator for the property having an invalid value
        /// </summary>
        /// <param name="control">Control to mark as in error</param>
        /// <param name="text">The text to show on error</param>
        protected internal void SetError(Control control, string text)
        {
            // Icon alignment and blink style are reapplied on every call, so every marked control
            // shows its icon top-right and steady.
            MessageHandler.DebugEntry();

            errorProvider1.SetError(control, text);
            errorProvider1.SetIconAlignment(control, ErrorIconAlignment.TopRight);
            errorProvider1.BlinkStyle = ErrorBlinkStyle.NeverBlink;

            MessageHandler.DebugEnhanced(text);
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// Resize the parent controls according to the controls inside.
        /// </summary>
        /// <returns>The minimum size required by the control</returns>
        protected override Size ResizeControls()
        {
            MessageHandler.DebugEntry();
            // Stays Size.Empty when there is no edit control or label, as with the designer's
            // ConcreteIndexEditorBase whose EditControl is null.
            Size minimumSize = Size.Empty;
            if (EditControl != null && labelIndexName != null)
            {
                // Calculate the minimum size required for the label and the control
                Size requiredSize = EditControl.Margin.Size;
                // Width is the wider of the edit control plus 20 and the label. With the designer
                // sizes, a combo of 88 gives 108 against a label of 64, so 108 plus the control's
                // horizontal margin.
                requiredSize.Width += Math.Max(EditControl.Width + 20, labelIndexName.Width);

                // Edit control, name label and the label's vertical margin stacked. With a 21-high
                // combo, a 13-high label and a margin of 3 on each side: 21 + 13 + 6 = 40, plus
                // the control's vertical margin.
                requiredSize.Height += EditControl.Height + labelIndexName.Height +
                                       labelIndexName.Margin.Vertical;

                //reposition label
                labelIndexName.Top = EditControl.Top + EditControl.Height + labelIndexName.Margin.Vertical;

                // Room for extra controls is added last so derived editors can reserve space
                // without touching this layout arithmetic.
                minimumSize = requiredSize + AdditionalSpaceRequired;
                MessageHandler.DebugEnhancedFormat(CultureInfo.InvariantCulture, "minimumSize:{0}", minimumSize);
            }

            MessageHandler.DebugExit(minimumSize);
            return minimumSize;
        }

        /// <summary>
        /// Called when FontChanged event occurs
        /// </summary>
        /// <param name="e">Font event arguments</param>
        protected override void OnFontChanged(EventArgs e)
        {
            MessageHandler.DebugEntry();
            base.OnFontChanged(e);

            // Parent is null until the control is placed in a container; the label then keeps its
            // own font.
            if (Parent != null)
            {
                // Use the same font as our parent container.
                labelIndexName.Font = Parent.Font;
            }

            // Resize as required.
            Size = ResizeControls();
            MessageHandler.DebugExit();
        }

        /// <summary>
        /// The index value
        /// </summary>
        protected internal int mValue = int.MaxValue;

        /// <summary>
        /// Initializes a new instance of the <see cref="IndexEditorBase"/> class.
        /// </summary>
        public IndexEditorBase()
        {
            MessageHandler.DebugEntry();
            InitializeComponent();
            MessageHandler.DebugExit();
        }

        #region Designer
        //This part contains the designer code for IndexEditorBase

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
            this.components = new System.ComponentModel.Container();
            this.labelIndexName = new System.Windows.Forms.Label();
            this.errorProvider1 = new System.Windows.Forms.ErrorProvider(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.errorProvider1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this)).BeginInit();
            this.SuspendLayout();
            // 
            // labelIndexName
            // 
            this.labelIndexName.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.labelIndexName.AutoSize = true;
            this.labelIndexName.Location = new System.Drawing.Point(3, 24);
            this.labelIndexName.Margin = new System.Windows.Forms.Padding(3);
            this.labelIndexName.Name = "LabelIndexName";
            this.labelIndexName.Size = new System.Drawing.Size(64, 13);
            this.labelIndexName.TabIndex = 11;
            this.labelIndexName.Text = "Index Name";
            // 
            // errorProvider1
            // 
            this.errorProvider1.ContainerControl = this;
            // 
            // IndexEditorBase
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.Controls.Add(this.labelIndexName);
            this.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.ForeColor = System.Drawing.SystemColors.ControlText;
            this.errorProvider1.SetIconAlignment(this, System.Windows.Forms.ErrorIconAlignment.TopRight);
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Name = "IndexEditorBase";
            this.Padding = new System.Windows.Forms.Padding(3, 3, 16, 3);
            this.Size = new System.Drawing.Size(100, 40);
            ((System.ComponentModel.ISupportInitialize)(this.errorProvider1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        /// <summary>
        /// Gets or sets (platform dependent) required designer variable.
        /// </summary>
        /// <value>The components.</value>
        private IContainer components;

        /// <summary>
        /// Error provider to hadle if error is encountered on editor
        /// </summary>
        protected internal ErrorProvider errorProvider1;
        private Label labelIndexName;
        #endregion

        /// <summary>
        /// Concrete implementation of the editor so that the designer can create an instance
        /// </summary>
        internal class ConcreteIndexEditorBase : IndexEditorBase
        {
            /// <summary>
            /// Returns null so the designer can create the editor, which makes ResizeControls
            /// return Size.Empty.
            /// </summary>
            public override Control EditControl
            {
                get { return null; }
            }

            public override string AdditionalInformation
            {
                get { return string.Empty; }
            }

            protected internal override void ParseMetadata(TableIndex tableIndex)
            {
            }

            protected internal override int DefaultValue
            {
                get { return 0; }
            }

            protected internal override int Value
            {
                get { return mValue; }
                set { mValue = value; }
            }

            public ConcreteIndexEditorBase()
            {
            }
        }
    }
}
