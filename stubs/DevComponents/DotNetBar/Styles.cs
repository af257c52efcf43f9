// Stand-in for the outside DevComponents control library: style objects that controls read when they paint.
using System;
using System.ComponentModel;
using System.Drawing;
using DevComponents.DotNetBar.Rendering;

namespace DevComponents.DotNetBar.Rendering
{
    // Colours of the parts of the colour scheme, taken from the system colours.
    internal static class ColorScheme
    {
        public static Color Resolve(eColorSchemePart part)
        {
            switch (part)
            {
                case eColorSchemePart.PanelBackground:
                case eColorSchemePart.BarBackground: return SystemColors.Control;
                case eColorSchemePart.PanelBackground2:
                case eColorSchemePart.BarBackground2: return SystemColors.ControlLight;
                case eColorSchemePart.PanelBorder:
                case eColorSchemePart.BarDockedBorder: return SystemColors.ControlDark;
                case eColorSchemePart.BarLightBorder: return SystemColors.ControlLightLight;
                case eColorSchemePart.PanelText:
                case eColorSchemePart.ItemText: return SystemColors.ControlText;
                // Any other part gives Color.Empty in this stub, so a style that names such a part
                // and has no explicit colour paints as if unset. DotNetBar instead takes each part
                // from its current colour table.
                default: return Color.Empty;
            }
        }
    }
}

namespace DevComponents.DotNetBar
{
    // Style of an element (cell, node, label background): colours, font, alignment and border.
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class ElementStyle : Component
    {
        public ElementStyle() { }
        public ElementStyle(Color backColor) { BackColor = backColor; }

        public string Name { get; set; }
        public string Class { get; set; } = "";
        public eCornerType CornerType { get; set; }
        public int CornerDiameter { get; set; }
        public Color TextColor { get; set; } = Color.Empty;
        public eColorSchemePart TextColorSchemePart { get; set; }
        public Color BackColor { get; set; } = Color.Empty;
        public Color BackColor2 { get; set; } = Color.Empty;
        public eColorSchemePart BackColorSchemePart { get; set; }
        public eColorSchemePart BackColor2SchemePart { get; set; }
        public int BackColorGradientAngle { get; set; }
        public Color BorderColor { get; set; } = Color.Empty;
        public eColorSchemePart BorderColorSchemePart { get; set; }
        public Color BorderBottomColor { get; set; } = Color.Empty;
        public eColorSchemePart BorderTopColorSchemePart { get; set; }
        public eStyleBorderType Border { get; set; }
        public eStyleBorderType BorderTop { get; set; }
        public eStyleBorderType BorderBottom { get; set; }
        public eStyleBorderType BorderLeft { get; set; }
        public eStyleBorderType BorderRight { get; set; }
        public int BorderWidth { get; set; }
        public int BorderTopWidth { get; set; }
        public int BorderBottomWidth { get; set; }
        public int BorderLeftWidth { get; set; }
        public int BorderRightWidth { get; set; }
        public int PaddingTop { get; set; }
        public int PaddingBottom { get; set; }
        public eStyleTextAlignment TextAlignment { get; set; }
        public eStyleTextAlignment TextLineAlignment { get; set; } = eStyleTextAlignment.Center;
        public bool WordWrap { get; set; }
        public Font Font { get; set; }

        // Colour to paint with: the explicit colour, else the scheme part's colour.
        internal Color ResolvedBackColor => !BackColor.IsEmpty ? BackColor : ColorScheme.Resolve(BackColorSchemePart);
        internal Color ResolvedTextColor => !TextColor.IsEmpty ? TextColor : ColorScheme.Resolve(TextColorSchemePart);
        internal Color ResolvedBorderColor => !BorderColor.IsEmpty ? BorderColor : ColorScheme.Resolve(BorderColorSchemePart);
    }

    // A colour given either directly or through a part of the colour scheme.
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class ColorEx
    {
        public Color Color { get; set; } = Color.Empty;
        public eColorSchemePart ColorSchemePart { get; set; }
        public Color GetColor() => !Color.IsEmpty ? Color : ColorScheme.Resolve(ColorSchemePart);
    }

    // Style of a PanelEx and its relatives.
    [TypeConverter(typeof(ExpandableObjectConverter))]
    public class ItemStyle
    {
        public ColorEx BackColor1 { get; } = new ColorEx();
        public ColorEx BackColor2 { get; } = new ColorEx();
        public ColorEx BorderColor { get; } = new ColorEx();
        public ColorEx ForeColor { get; } = new ColorEx();
        public StringAlignment Alignment { get; set; } = StringAlignment.Near;
        public StringAlignment LineAlignment { get; set; } = StringAlignment.Center;
        public int GradientAngle { get; set; }
        public eBorderType Border { get; set; }
        public int BorderWidth { get; set; } = 1;
        public eBorderSide BorderSide { get; set; } = eBorderSide.All;
        public eCornerType CornerType { get; set; }
        public int CornerDiameter { get; set; }
        public bool UseMnemonic { get; set; }
        public bool WordWrap { get; set; }
        public Font Font { get; set; }
    }

    public class LocalizeEventArgs : EventArgs
    {
        public string Key { get; set; }
        public string LocalizedValue { get; set; }
        public bool Handled { get; set; }
    }

    public delegate void DotNetBarManagerLocalizeEventHandler(object sender, LocalizeEventArgs e);

    // Keys of the library's own texts.
    public static class LocalizationKeys
    {
        public const string NavBarOptions = "navbar_options";
        public const string NavBarShowFewerButtons = "navbar_showfewerbuttons";
        public const string NavBarShowMoreButtons = "navbar_showmorebuttons";
        public const string CustomizeItemAddRemove = "cust_mnu_addremove";
        public const string MessageBoxOkButton = "messagebox_ok";
        public const string MessageBoxCancelButton = "messagebox_cancel";
        public const string MessageBoxYesButton = "messagebox_yes";
        public const string MessageBoxNoButton = "messagebox_no";
        public const string MessageBoxAbortButton = "messagebox_abort";
        public const string MessageBoxRetryButton = "messagebox_retry";
        public const string MessageBoxIgnoreButton = "messagebox_ignore";
        public const string MessageBoxCloseButton = "messagebox_close";
        public const string MessageBoxHelpButton = "messagebox_help";
        public const string MessageBoxTryAgainButton = "messagebox_tryagain";
        public const string MessageBoxContinueButton = "messagebox_continue";
        public const string MonthCalendarTodayButtonText = "monthcalendar_today";
        public const string MonthCalendarClearButtonText = "monthcalendar_clear";

        // Raised when the library needs one of its own texts; MessageBoxEx here shows the system's message box,
        // whose buttons carry the system's texts.
        public static event DotNetBarManagerLocalizeEventHandler LocalizeString;
    }
}
