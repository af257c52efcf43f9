// Stand-in for the outside DevComponents control library: the DotNetBar enums the callers name.
namespace DevComponents.DotNetBar
{
    public enum eCornerType { Inherit, Square, Rounded, Diagonal, Rectangular }
    public enum eDotNetBarStyle { OfficeXP, Office2003, VS2005, Office2007, Office2010, Windows7, StyleManagerControlled, Metro, VS, Office }
    /// <summary>
    /// Only six style names are declared here; the library's eStyle has more, so a name outside
    /// these does not compile against this stub.
    /// </summary>
    public enum eStyle { Office2007Blue, Office2010Blue, Metro, VisualStudio2012Light, OfficeMobile2014, Office2016 }
    public enum eColorSchemePart
    {
        None, BarBackground, BarBackground2, BarDockedBorder, BarLightBorder, ItemText, PanelBackground, PanelBackground2,
        PanelBorder, PanelText
    }
    public enum eBorderType { None, SingleLine, DoubleLine, Raised, Etched, Bump, Sunken, DotDash }
    public enum eStyleBorderType { None, Solid, Dash, Dot, DashDot, DashDotDot, Double, Etched }
    public enum eStyleTextAlignment { Near, Center, Far }
    public enum eBorderSide { None = 0, Left = 1, Right = 2, Top = 4, Bottom = 8, All = 15 }
    public enum eButtonColor { Flat, BlueOrb, BlueWithBackground, Magenta, OrangeWithBackground, Orange, Blue }
    public enum eButtonStyle { Default, ImageAndText, TextOnlyAlways }
    public enum eButtonTextAlignment { Center, Left, Right }
    public enum eHotTrackingStyle { Default, Image, ImageAndBackground, None }
    public enum eImagePosition { Left, Right, Top, Bottom }
    public enum eItemAlignment { Near, Center, Far }
    public enum eLayoutType { Toolbar, DockContainer, TaskList }
    public enum eOrientation { Horizontal, Vertical }
    public enum ePropertySort { Alphabetical, Categorized, CategorizedAlphabetical, NoSort }
    public enum eSelectionMode { None, One, MultiSimple, MultiExtended }
    public enum eDockSide { None, Left, Right, Top, Bottom, Document }
    public enum eTabStripAlignment { Top, Bottom, Left, Right }
    public enum eTooltipColor { Default, Gray, Yellow, Blue }
    public enum eWatermarkBehavior { HideOnFocus, HideNonEmpty }
    public enum eEventSource { Code, Mouse, Keyboard }

    // Shortcut keys map onto Windows Forms Keys so a host can dispatch them.
    public enum eShortcut
    {
        None = 0,
        F1 = System.Windows.Forms.Keys.F1, F2 = System.Windows.Forms.Keys.F2, F3 = System.Windows.Forms.Keys.F3,
        F4 = System.Windows.Forms.Keys.F4, F5 = System.Windows.Forms.Keys.F5, F6 = System.Windows.Forms.Keys.F6,
        F7 = System.Windows.Forms.Keys.F7, F8 = System.Windows.Forms.Keys.F8, F9 = System.Windows.Forms.Keys.F9,
        F10 = System.Windows.Forms.Keys.F10, F11 = System.Windows.Forms.Keys.F11, F12 = System.Windows.Forms.Keys.F12,
        Del = System.Windows.Forms.Keys.Delete, Ins = System.Windows.Forms.Keys.Insert,
        AltDown = System.Windows.Forms.Keys.Alt | System.Windows.Forms.Keys.Down,
        CtrlA = System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.A,
        CtrlC = System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.C,
        CtrlV = System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.V,
        CtrlX = System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.X,
        CtrlY = System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.Y,
        CtrlZ = System.Windows.Forms.Keys.Control | System.Windows.Forms.Keys.Z
    }
}
