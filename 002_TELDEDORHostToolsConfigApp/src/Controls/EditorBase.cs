using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace TELDEDOR.HostTools.ConfigApp.Controls
{
    /// <summary>
    /// Base of the small editors the key editor places beside a value (the table index editors):
    /// one edit control, a line of help shown as its tooltip, collected validation errors, and a
    /// ValueChanged event.
    /// </summary>
    public abstract class EditorBase : UserControl, ISupportInitialize
    {
        readonly ToolTip mToolTip = new ToolTip();

        public event EventHandler ValueChanged;

        /// <summary>The control that holds the value.</summary>
        public abstract Control EditControl { get; }

        /// <summary>Help on the value, shown as the edit control's tooltip.</summary>
        public abstract string AdditionalInformation { get; }

        /// <summary>Space wanted beyond the edit control and its label.</summary>
        protected virtual Size AdditionalSpaceRequired { get; set; }

        /// <summary>Lays out the controls and returns the size the editor needs.</summary>
        protected virtual Size ResizeControls()
        {
            return Size;
        }

        /// <summary>Errors found in the metadata, one a line.</summary>
        protected string ValidationErrors { get; set; } = string.Empty;

        protected void SetToolTip()
        {
            if (EditControl != null)
            {
                mToolTip.SetToolTip(EditControl, AdditionalInformation);
            }
        }

        protected void OnValueChanged()
        {
            ValueChanged?.Invoke(this, EventArgs.Empty);
        }

        void ISupportInitialize.BeginInit()
        {
        }

        void ISupportInitialize.EndInit()
        {
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                mToolTip.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
