using System;
using System.ComponentModel;
using System.Globalization;
using System.Windows.Forms;

using TELDEDOR.HostTools.Common.EngineFrameworkClr;
using TELDEDOR.HostTools.Common.Util;
using TELDEDOR.Hyd.ConfigurationTools;


namespace TELDEDOR.HostTools.ConfigApp
{
    /// <summary>
    /// Dialog that asks for a key ID for the active subsystem's store area. ActiveSubsystem must be
    /// set before the form loads or ValidationOk runs, since both dereference it.
    /// </summary>
    public class PsStoreKeyDialog : Form
    {
        #region Properties

        public Subsystem ActiveSubsystem { get; set; }

        /// <summary>
        /// Holds 0 until a valid ID is accepted, and is reset to 0 when the entered ID is out of
        /// range.
        /// </summary>
        public int KeyPsId { get; set; }

        private int MaxPsId { get; set; }

        private int MinPsId { get; set; }

        private string ErrorText { get; set; }

        private bool IsForPsAudio { get { return ActiveSubsystem.Type == SubsystemTypes.PSAUDIO; } }
        #endregion Properties

        #region Constructor

        public PsStoreKeyDialog()
        {
            KeyPsId = 0;
            // Defaults only; the Load handler replaces MaxPsId according to the subsystem type.
            MinPsId = 1;
            MaxPsId = UInt16.MaxValue;
            InitializeComponent();
        }

        #endregion Constructor

        #region GUI event handlers

        private void PsStoreKeyDialog_Load(object sender, EventArgs e)
        {
            ErrorText = string.Empty;

            Text = "Adding key to the " + ActiveSubsystem.Alias + " store area";
            labelPrompt.Text = "Select a key ID, then press OK to add it";

            // Adjust the range of PS key values depending on the type of store being configured
            MaxPsId = IsForPsAudio ? 0xFFFFFF : 0xFFFF;

            // Create an appropriate prompt (eg. for decimal or hex), and set the corresponding default key ID.
            string formatStr = IsForPsAudio ? "x" : "d";
            // A PSAUDIO store is prompted in hex, for example "0x1 to 0xffffff"; other stores in
            // decimal, "1 to 65535".
            string headerStr = IsForPsAudio ? "0x" : string.Empty;
            labelKeyPsId.Text = string.Format("PS Store Key ID ({0} to {1}):",
                                              headerStr + MinPsId.ToString(formatStr),
                                              headerStr + MaxPsId.ToString(formatStr));
            // The text box starts at the minimum ID in the same notation, "0x1" or "1".
            textBoxKeyPsId.Text = headerStr + MinPsId.ToString(formatStr);
        }

        public bool ValidationOk()
        {
            // Reset on every call so a previous failure does not block a later valid entry.
            ErrorText = string.Empty;

            string formatStr = "d";
            string headerStr = string.Empty;
            int enteredID = 0;

            // Check for hex style 0x input for the key ID
            if (textBoxKeyPsId.Text.StartsWith("0x") || textBoxKeyPsId.Text.StartsWith("0X"))
            {
                // Note: The header will just be echoed back with the PS Key ID
                formatStr = IsForPsAudio ? "x06" : "x02";
                // Hex input echoes the range as padded hex: "0x000001 to 0xffffff" for PSAUDIO,
                // "0x01 to 0xffff" otherwise. Because MaxLength is 9, at most 7 hex digits follow
                // the prefix, so "0x1000000" (16777216) parses but fails the range check.
                headerStr = "0x";

                // Try to convert the Id to an integer
                if (!int.TryParse(textBoxKeyPsId.Text.Substring(2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out enteredID))
                {
                    //Conversion failed - add a prompt to the error text
                    ErrorText = string.Format(CultureInfo.InvariantCulture,
                                              "Invalid hex number format found [{0}]" +
                                              "\nExpected a number between {1} and {2}",
                                              textBoxKeyPsId.Text,
                                              headerStr + MinPsId.ToString(formatStr),
                                              headerStr + MaxPsId.ToString(formatStr));
                }
            }
            // Otherwise, try to convert a plain decimal style input.
            else if (!int.TryParse(textBoxKeyPsId.Text, out enteredID))
            {
                //Conversion failed - add a prompt to the error text
                ErrorText = string.Format(CultureInfo.InvariantCulture,
                                          "Invalid number format found [{0}]" +
                                          "\nExpected a number between {1} and {2}",
                                          textBoxKeyPsId.Text,
                                          MinPsId,
                                          MaxPsId);
            }

            // If the ID converteded ok, make sure it is within the allowed minimum and maximum range
            if (string.IsNullOrEmpty(ErrorText))
            {
                // The range is inclusive. Since MinPsId is 1, an entry of 0 is always rejected. A
                // negative decimal such as "-5" parses, because the decimal branch accepts a sign,
                // and is then rejected here.
                if (enteredID >= MinPsId && enteredID <= MaxPsId)
                {
                    KeyPsId = enteredID;
                }
                else
                {
                    // The range is shown in hex only if the user typed hex; decimal input gets a
                    // decimal range.
                    string error = "The key ID is out of range for the {0} store" +
                                   "\n(must be between {1} and {2})";

                    // Let the user know what the allowed minimum and maximum key ID values are
                    ErrorText = string.Format(CultureInfo.InvariantCulture,
                                              error,
                                              ActiveSubsystem.Alias,
                                              headerStr + MinPsId.ToString(formatStr),
                                              headerStr + MaxPsId.ToString(formatStr));
                    KeyPsId = 0;
                }
            }

            // Valid only when neither parsing nor the range check produced an error.
            return string.IsNullOrEmpty(ErrorText);
        }

        /// <summary>
        /// Only this handler sets the result: OK once the ID is valid, else None, which keeps the
        /// dialog open (under Mono a button carrying a DialogResult closes the dialog whatever this sets).
        /// </summary>
        private void buttonOK_Click(object sender, EventArgs e)
        {
            // Make sure that the value entered by the user is valid
            if (ValidationOk())
            {
                // Return the selected Key ID to the calling form
                DialogResult = DialogResult.OK;
            }
            else
            {
                // Display the error text informing the user what is wrong with the ID entered
                MessageBox.Show(ErrorText,
                                AssemblyInfo.Title(),
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error,
                                MessageBoxDefaultButton.Button1);

                // Do not return to the calling form without a valid Key ID
                DialogResult = DialogResult.None;
            }
        }

        #endregion GUI event handlers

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
            this.buttonCancel = new System.Windows.Forms.Button();
            this.buttonOK = new System.Windows.Forms.Button();
            this.textBoxKeyPsId = new System.Windows.Forms.TextBox();
            this.labelKeyPsId = new System.Windows.Forms.Label();
            this.labelPrompt = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // buttonCancel
            // 
            this.buttonCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonCancel.Location = new System.Drawing.Point(249, 94);
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.Size = new System.Drawing.Size(75, 23);
            this.buttonCancel.TabIndex = 3;
            this.buttonCancel.Text = "Cancel";
            this.buttonCancel.UseVisualStyleBackColor = true;
            // 
            // buttonOK
            // 
            this.buttonOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.buttonOK.Location = new System.Drawing.Point(168, 94);
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Size = new System.Drawing.Size(75, 23);
            this.buttonOK.TabIndex = 2;
            this.buttonOK.Text = "OK";
            this.buttonOK.UseVisualStyleBackColor = true;
            this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
            // 
            // textBoxKeyPsId
            // 
            this.textBoxKeyPsId.Location = new System.Drawing.Point(246, 25);
            this.textBoxKeyPsId.MaxLength = 9;
            this.textBoxKeyPsId.Name = "textBoxKeyPsId";
            this.textBoxKeyPsId.Size = new System.Drawing.Size(63, 20);
            this.textBoxKeyPsId.TabIndex = 5;
            // 
            // labelKeyPsId
            // 
            this.labelKeyPsId.AutoSize = true;
            this.labelKeyPsId.Location = new System.Drawing.Point(28, 25);
            this.labelKeyPsId.Name = "labelKeyPsId";
            this.labelKeyPsId.Size = new System.Drawing.Size(84, 13);
            this.labelKeyPsId.TabIndex = 4;
            this.labelKeyPsId.Text = "PS Store Key ID";
            // 
            // labelPrompt
            // 
            this.labelPrompt.AutoSize = true;
            this.labelPrompt.Location = new System.Drawing.Point(28, 56);
            this.labelPrompt.Name = "labelPrompt";
            this.labelPrompt.Size = new System.Drawing.Size(194, 13);
            this.labelPrompt.TabIndex = 6;
            this.labelPrompt.Text = "Select a key ID, then press OK to add it";
            // 
            // PsStoreKeyDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(334, 126);
            this.Controls.Add(this.labelPrompt);
            this.Controls.Add(this.textBoxKeyPsId);
            this.Controls.Add(this.labelKeyPsId);
            this.Controls.Add(this.buttonCancel);
            this.Controls.Add(this.buttonOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "PsStoreKeyDialog";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Adding key to a PS store area";
            this.Load += new System.EventHandler(this.PsStoreKeyDialog_Load);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private IContainer components;
        private Button buttonCancel;
        private Button buttonOK;
        private TextBox textBoxKeyPsId;
        private Label labelKeyPsId;
        private Label labelPrompt;

        #endregion Designer
    }
}
