/*
 * Builds its UI in code: a text box spanning two rows beside up and down RepeatButtons. The
 * buttons step the value by Increment through Clamp. Typed text is committed on focus loss or
 * Enter through TryParse, clamped when in range trouble and discarded when unparsable. Setting
 * Value rewrites the text via Format and raises PropertyChanged. HexUpDown changes only Format and
 * TryParse, so stepping and clamping are shared.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace apsUtils
{
    /// <summary>
    /// A number box with up/down buttons, kept within Minimum..Maximum and stepped by Increment.
    /// PropertyChanged("Value") tells the owner of every change.
    /// </summary>
    public class NumericUpDown : UserControl, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        private readonly TextBox textBox = new TextBox { VerticalContentAlignment = VerticalAlignment.Center };
        private decimal value;

        public decimal Minimum { get; set; }
        public decimal Maximum { get; set; }
        public decimal Increment { get; set; } = 1;

        public decimal Value
        {
            get { return value; }
            // The setter does not clamp, so only the buttons and Commit keep the range. It
            // notifies even when the value is unchanged.
            set
            {
                this.value = value;
                textBox.Text = Format(value);
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Value"));
            }
        }

        public NumericUpDown(decimal min, decimal max)
        {
            Minimum = min;
            Maximum = max;
            Grid grid = new Grid();
            grid.ColumnDefinitions.Add(new ColumnDefinition());
            grid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            grid.RowDefinitions.Add(new RowDefinition());
            grid.RowDefinitions.Add(new RowDefinition());
            Grid.SetRowSpan(textBox, 2);
            grid.Children.Add(textBox);
            grid.Children.Add(MakeButton("\u25B2", 0, 1));
            grid.Children.Add(MakeButton("\u25BC", 1, -1));
            textBox.LostFocus += (s, e) => Commit();
            textBox.KeyDown += (s, e) => { if (e.Key == Key.Enter) Commit(); };
            Content = grid;
            // Set last so the text box shows the minimum at once; no handler can be attached yet,
            // so nothing is notified.
            Value = min;
        }

        private RepeatButton MakeButton(string glyph, int row, int direction)
        {
            RepeatButton btn = new RepeatButton { Content = glyph, FontSize = 6, Padding = new Thickness(2, 0, 2, 0) };
            Grid.SetColumn(btn, 1);
            Grid.SetRow(btn, row);
            // RepeatButton keeps raising Click while held. With range 0..10 at 10, up gives
            // Clamp(11) = 10.
            btn.Click += (s, e) => Value = Clamp(value + direction * Increment);
            return btn;
        }

        private decimal Clamp(decimal v)
        {
            // Min before Max: if Minimum exceeds Maximum, the result is Minimum.
            return Math.Max(Minimum, Math.Min(Maximum, v));
        }

        /// <summary>Takes the typed text; text that is not a number restores the current value.</summary>
        private void Commit()
        {
            decimal parsed;
            // With range 0..100, "150" becomes 100. Text like "abc" re-sets the current value,
            // which restores the displayed text.
            Value = TryParse(textBox.Text.Trim(), out parsed) ? Clamp(parsed) : value;
        }

        protected virtual string Format(decimal v)
        {
            // Uses the current culture, so the decimal and group separators follow the user's
            // settings.
            return v.ToString(CultureInfo.CurrentCulture);
        }

        protected virtual bool TryParse(string text, out decimal v)
        {
            return decimal.TryParse(text, NumberStyles.Number, CultureInfo.CurrentCulture, out v);
        }
    }

    /// <summary>The same box showing and reading its value in hexadecimal.</summary>
    public class HexUpDown : NumericUpDown
    {
        public HexUpDown(decimal min, decimal max) : base(min, max)
        {
        }

        protected override string Format(decimal v)
        {
            // Uppercase hex without a prefix; 255 shows as FF.
            return ((uint)v).ToString("X");
        }

        protected override bool TryParse(string text, out decimal v)
        {
            uint u;
            // AllowHexSpecifier rejects a "0x" prefix, so it is removed first; "0x1F" parses as
            // 31. On failure u is 0 but ok is false, so Commit keeps the current value.
            bool ok = uint.TryParse(text.Replace("0x", "").Replace("0X", ""), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, out u);
            v = u;
            return ok;
        }
    }
}
