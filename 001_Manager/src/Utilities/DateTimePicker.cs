/*
 * Shows a DateTime in a standard or custom pattern and parses edits back with that same pattern;
 * any change to Value, Format or CustomFormat rewrites Text through ShowValue.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;

namespace Manager.Utilities
{
    /// <summary>
    /// Text box holding a date and time in Value, shown in the chosen DateTimePickerFormat; the text
    /// is read back into Value when the box loses focus and left as it was if it does not parse.
    /// </summary>
    public class DateTimePicker : TextBox
    {
        /// <summary>
        /// DateTime.Now is read once, when the property is registered, so every instance shares
        /// that default; Value binds two-way without a mode being set.
        /// </summary>
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register(nameof(Value), typeof(DateTime), typeof(DateTimePicker),
            new FrameworkPropertyMetadata(DateTime.Now, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((DateTimePicker)d).ShowValue()));

        public static readonly DependencyProperty FormatProperty = DependencyProperty.Register(nameof(Format), typeof(DateTimePickerFormat), typeof(DateTimePicker),
            new PropertyMetadata(DateTimePickerFormat.Time, (d, e) => ((DateTimePicker)d).ShowValue()));

        public static readonly DependencyProperty CustomFormatProperty = DependencyProperty.Register(nameof(CustomFormat), typeof(string), typeof(DateTimePicker),
            new PropertyMetadata("g", (d, e) => ((DateTimePicker)d).ShowValue()));

        public DateTimePicker()
        {
            // Property callbacks do not run for default values, so without this call Text stays
            // empty until a property changes.
            this.ShowValue();
        }

        public DateTime Value
        {
            get { return (DateTime)GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }

        public DateTimePickerFormat Format
        {
            get { return (DateTimePickerFormat)GetValue(FormatProperty); }
            set { SetValue(FormatProperty, value); }
        }

        public string CustomFormat
        {
            get { return (string)GetValue(CustomFormatProperty); }
            set { SetValue(CustomFormatProperty, value); }
        }

        private string FormatString
        {
            get
            {
                // Long gives the long date pattern, Short the short date pattern and Time the
                // short time pattern; any other value uses CustomFormat, whose default "g" is the
                // general date with short time.
                switch (this.Format)
                {
                    case DateTimePickerFormat.Long: return "D";
                    case DateTimePickerFormat.Short: return "d";
                    case DateTimePickerFormat.Time: return "t";
                    default: return this.CustomFormat;
                }
            }
        }

        private void ShowValue()
        {
            this.Text = this.Value.ToString(this.FormatString, CultureInfo.CurrentCulture);
        }

        protected override void OnLostFocus(RoutedEventArgs e)
        {
            base.OnLostFocus(e);
            DateTime parsed;
            // Text must match the shown pattern exactly; under Long or Short the parsed time of
            // day is midnight.
            if (DateTime.TryParseExact(this.Text, this.FormatString, CultureInfo.CurrentCulture, DateTimeStyles.None, out parsed))
            {
                // A time-only format keeps the date part of the current value.
                this.Value = this.Format == DateTimePickerFormat.Time ? this.Value.Date + parsed.TimeOfDay : parsed;
            }
            // After a failed parse this puts back the text of the unchanged Value, and setting
            // Value to an equal value raises no callback that would do it.
            this.ShowValue();
        }
    }
}
