// Stand-in for the outside DevComponents control library: the input editors (date/time, number) and combo items.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;

namespace DevComponents.Editors
{
    public enum eDateTimePickerFormat { Short, Long, ShortTime, LongTime, Custom }

    // An entry of a ComboBoxEx; the list shows its Text.
    public class ComboItem : Component
    {
        public ComboItem() { }
        public ComboItem(string text) { Text = text; }

        public string Text { get; set; }
        public object Value { get; set; }
        public object Tag { get; set; }
        public Color ForeColor { get; set; } = Color.Empty;
        public Color BackColor { get; set; } = Color.Empty;
        public Image Image { get; set; }
        public string FontName { get; set; }
        public float FontSize { get; set; }
        public override string ToString() => Text ?? "";
    }

    // A number box for double values, on NumericUpDown.
    public class DoubleInput : NumericUpDown
    {
        public DoubleInput()
        {
            DecimalPlaces = 2;
            base.Minimum = decimal.MinValue;
            base.Maximum = decimal.MaxValue;
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public InputButtonSettings ButtonFreeText { get; } = new InputButtonSettings();
        /// <summary>
        /// Nothing reads this here, so the up-down buttons always show. In the library, false hides
        /// them.
        /// </summary>
        public bool ShowUpDown { get; set; } = true;

        public new double Value { get => (double)base.Value; set => base.Value = Clamp(value); }
        public new double Increment { get => (double)base.Increment; set => base.Increment = (decimal)value; }
        /// <summary>
        /// The limits pass through decimal, so a bound such as double.MinValue or NaN throws
        /// OverflowException here. The library's DoubleInput keeps its limits as doubles.
        /// </summary>
        public double MinValue { get => (double)Minimum; set => Minimum = (decimal)value; }
        public double MaxValue { get => (double)Maximum; set => Maximum = (decimal)value; }

        private decimal Clamp(double v) => Math.Max(Minimum, Math.Min(Maximum, (decimal)v));
    }
}

namespace DevComponents.Editors.DateTimeAdv
{
    public class MonthCalendarAdv
    {
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public ElementStyle CommandsBackgroundStyle { get; } = new ElementStyle();
        public ElementStyle NavigationBackgroundStyle { get; } = new ElementStyle();
        public Size CalendarDimensions { get; set; }
        public bool ClearButtonVisible { get; set; }
        public bool TodayButtonVisible { get; set; }
        public DateTime DisplayMonth { get; set; }
        public DayOfWeek FirstDayOfWeek { get; set; }
    }

    // A date/time box with a drop-down calendar, on DateTimePicker.
    public class DateTimeInput : DateTimePicker, ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public ElementStyle BackgroundStyle { get; } = new ElementStyle();
        public InputButtonSettings ButtonDropDown { get; } = new InputButtonSettings();
        public MonthCalendarAdv MonthCalendar { get; } = new MonthCalendarAdv();
        public eDotNetBarStyle Style { get; set; }
        public bool IsPopupCalendarOpen { get; set; }

        public new eDateTimePickerFormat Format
        {
            get => base.Format == DateTimePickerFormat.Custom ? eDateTimePickerFormat.Custom
                : base.Format == DateTimePickerFormat.Long ? eDateTimePickerFormat.Long
                : base.Format == DateTimePickerFormat.Time ? eDateTimePickerFormat.LongTime : eDateTimePickerFormat.Short;
            // ShortTime maps to the long time format here, so a box set to ShortTime reads back as
            // LongTime and shows the long time format. The library keeps ShortTime and shows the
            // short time format.
            set => base.Format = value == eDateTimePickerFormat.Custom ? DateTimePickerFormat.Custom
                : value == eDateTimePickerFormat.Long ? DateTimePickerFormat.Long
                : value == eDateTimePickerFormat.Short ? DateTimePickerFormat.Short : DateTimePickerFormat.Time;
        }

        // The text a value shows in this box's format.
        internal string FormatValue(DateTime value)
        {
            switch (base.Format)
            {
                case DateTimePickerFormat.Custom: return value.ToString(CustomFormat);
                case DateTimePickerFormat.Long: return value.ToLongDateString();
                case DateTimePickerFormat.Time: return value.ToLongTimeString();
                default: return value.ToShortDateString();
            }
        }
    }
}

namespace DevComponents.DotNetBar.Layout
{
    public enum eLayoutPosition { Default, Top, Bottom, Left, Right }
    public enum eLayoutSizeType { Percent, Pixel }

    public class LayoutGroup : Component
    {
        public string Name { get; set; }
        public string Text { get; set; }
        public int Height { get; set; }
        public int Width { get; set; }
        public Size MinSize { get; set; }
        public eLayoutPosition TextPosition { get; set; }
        public eLayoutSizeType WidthType { get; set; }
    }
}
