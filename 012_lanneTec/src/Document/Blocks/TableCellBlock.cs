/*
 * Represents a table cell that holds paragraph blocks and carries merge, span, width, alignment
 * and shading settings, and renders it as HTML, plain text or Open XML. GetDOCX chooses one of two
 * Open XML builders based on the DOM's target renderer type. Both builders produce the same core
 * cell properties, but the Gnostice builder adds a grid span and drops cells merged into their
 * left neighbour, while the Word builder emits every cell with merge markers. The owning row
 * assigns WidthPercent from the current column definitions just before each cell's Open XML is
 * built.
 */
namespace lanneTec.Document.Blocks;

using System.Collections.Generic;
using DocumentFormat.OpenXml;
using lanneTec.Document.Elements;
using lanneTec.Document.Renderers;
using Generators;
using Elements;
using Generators.Attributes;
using DOCXStyles;

using W = DocumentFormat.OpenXml.Wordprocessing;

public sealed class TableCellBlock : Block
{
    /// <summary>
    /// MergeLeft and MergeUp mark a cell as a continuation of the cell to its left or above; such
    /// cells produce no HTML, and in the Gnostice builder no Open XML cell either.
    /// </summary>
    private bool _MergeLeft = false;
    private bool _MergeUp = false;
    /// <summary>
    /// A span of 0 or 1 means a single cell; only values above 1 produce colspan/rowspan attributes
    /// or a grid span, and RowSpan is used only by the HTML output.
    /// </summary>
    private int _RowSpan = 0;
    private int _ColSpan = 0;
    /// <summary>
    /// Percent of the table width, where 0 means automatic width; TableRowBlock overwrites it
    /// before Open XML rendering.
    /// </summary>
    private double _WidthPercent = 0;
    private DOCXGenerator.JustificationTypes _Justification = DOCXGenerator.JustificationTypes.General;
    private DOCXGenerator.VerticalAlignmentTypes _VerticalAlignment = DOCXGenerator.VerticalAlignmentTypes.Top;
    /// <summary>
    /// When null, no shading element is written.
    /// </summary>
    private ShadingDOCXProperties _ShadingProperties;

    /// <summary>
    /// Sets the back-reference so the paragraph knows which cell contains it.
    /// </summary>
    public void AddParagraph(ParagraphBlock poParagraph)
    {
        _Elements.Add(poParagraph);
        poParagraph._Parent = this;
    }

    /// <summary>
    /// Paragraphs are added in array order and each gets this cell as its parent.
    /// </summary>
    public void AddParagraphs(ParagraphBlock[] poParagraphs)
    {
        _Elements.AddRange(poParagraphs);
        foreach (ParagraphBlock oParagraph in poParagraphs)
        {
            oParagraph._Parent = this;
        }
    }

    public bool MergeLeft
    {
        get
        {
            return _MergeLeft;
        }
        set
        {
            _MergeLeft = value;
        }
    }

    public bool MergeUp
    {
        get
        {
            return _MergeUp;
        }
        set
        {
            _MergeUp = value;
        }
    }

    public int RowSpan
    {
        get
        {
            return _RowSpan;
        }
        set
        {
            _RowSpan = value;
        }
    }


    public int ColSpan
    {
        get
        {
            return _ColSpan;
        }
        set
        {
            _ColSpan = value;
        }
    }

    /// <summary>
    /// Internal because the row sets it from the column definitions rather than callers setting it
    /// directly.
    /// </summary>
    internal double WidthPercent
    {
        get
        {
            return _WidthPercent;
        }
        set
        {
            _WidthPercent = value;
        }
    }

    public DOCXGenerator.JustificationTypes Justification
    {
        get
        {
            return _Justification;
        }
        set
        {
            _Justification = value;
        }
    }

    public DOCXGenerator.VerticalAlignmentTypes VerticalAlignment
    {
        get
        {
            return _VerticalAlignment;
        }
        set
        {
            _VerticalAlignment = value;
        }
    }

    public ShadingDOCXProperties ShadingProperties
    {
        get
        {
            return _ShadingProperties;
        }
        set
        {
            _ShadingProperties = value;
        }
    }

    /// <summary>
    /// iTabs keeps the indent level for this cell's own tags, and the shared level is raised so
    /// child markup indents one step deeper, then lowered again before returning.
    /// </summary>
    public override string GetHTML()
    {
        int iTabs = Element._SyntaxTabRunLevel;
        Element._SyntaxTabRunLevel++;
        string sText;
        string sHeadAttributes = "";
        // A merged cell emits nothing, because the starting cell's colspan or rowspan already
        // covers its grid position.
        if (MergeLeft == true || MergeUp == true)
        {
            return "";
        }

        sText = "";
        foreach (Element oElement in _Elements)
        {
            sText = sText + oElement.GetHTML();
        }

        // Style-defined attributes come first, and span and align attributes are appended after
        // them.
        sHeadAttributes = GetHTMLTagAttributeString(" ", "");
        if (_ColSpan > 1)
        {
            sHeadAttributes = sHeadAttributes + " colspan=\"" + _ColSpan.ToString() + "\"";
        }
        if (_RowSpan > 1)
        {
            sHeadAttributes = sHeadAttributes + " rowspan=\"" + _RowSpan.ToString() + "\"";
        }

        // General adds no align attribute, Both and Distribute both map to justify, and any value
        // not listed in the switch adds nothing.
        if (Justification != DOCXGenerator.JustificationTypes.General)
        {
            switch (Justification)
            {
                case DOCXGenerator.JustificationTypes.Left:
                    sHeadAttributes += " align=\"left\"";
                    break;
                case DOCXGenerator.JustificationTypes.Right:
                    sHeadAttributes += " align=\"right\"";
                    break;
                case DOCXGenerator.JustificationTypes.Both:
                case DOCXGenerator.JustificationTypes.Distribute:
                    sHeadAttributes += " align=\"justify\"";
                    break;
                case DOCXGenerator.JustificationTypes.Center:
                    sHeadAttributes += " align=\"center\"";
                    break;
            }
        }

        string sRet = "\n" + GetSyntaxTabString(iTabs) + "<td class=\"" + GetHTMLAttributeStyleName() + "\"" + sHeadAttributes + ">" + sText + "\n" + GetSyntaxTabString(iTabs) + "</td>";
        Element._SyntaxTabRunLevel--;
        return sRet;
    }

    /// <summary>
    /// Child texts are joined with no separator, so a cell with no paragraphs yields an empty
    /// string.
    /// </summary>
    public override string GetPlainText()
    {
        string sText = "";

        foreach (Element oElement in _Elements)
        {
            sText = sText + oElement.GetPlainText();
        }

        return sText;
    }

    public TableCellBlock(Attribute[] poAttributes = null)
        : base(poAttributes)
    {
    }

    public TableCellBlock(ParagraphBlock[] poParagraphs, Attribute[] poAttributes = null)
        : base(poAttributes)
    {
        AddParagraphs(poParagraphs);
    }

    /// <summary>
    /// pdWidth is a percent of the table width, for example 50 for half.
    /// </summary>
    public TableCellBlock(ParagraphBlock[] poParagraphs, double pdWidth, Attribute[] poAttributes = null)
        : base(poAttributes)
    {
        AddParagraphs(poParagraphs);
        _WidthPercent = pdWidth;
    }

    /// <summary>
    /// Builds the cell for the Word renderer; every cell is emitted, including merged ones, and the
    /// merge markers tell Word how to join them.
    /// </summary>
    public List<OpenXmlElement> GetDOCX_Word(DOM poDOM)
    {
        List<OpenXmlElement> oElements = new ();

        W.TableCellProperties oCellProperties = new ();
        
        oCellProperties.Append();

        W.TableCell oCell;

        // Clear pattern shows only the fill colour, with no hatching over it.
        if (_ShadingProperties != null)
        {
            W.Shading oShading = new ()
            {
                Color = _ShadingProperties.Color,
                Fill = _ShadingProperties.Fill,
                Val = W.ShadingPatternValues.Clear,
            };
            oCellProperties.Append(oShading);
        }

        // Open XML pct widths are counted in fiftieths of a percent, so 25 percent becomes 1250,
        // and 0 falls back to automatic width.
        if (_WidthPercent == 0)
        {
            oCellProperties.TableCellWidth = new W.TableCellWidth { Type = W.TableWidthUnitValues.Auto };
        }
        else
        {
            oCellProperties.TableCellWidth = new W.TableCellWidth { Width = ((int)(System.Math.Round(_WidthPercent*50))).ToString(), Type = W.TableWidthUnitValues.Pct };
        }

        // Restart begins a merged region and Continue joins the cell to the region on its left;
        // non-merged cells get Restart as well.
        if (_MergeLeft == true)
        {
            oCellProperties.HorizontalMerge = new W.HorizontalMerge { Val = W.MergedCellValues.Continue };
        }
        else
        {
            oCellProperties.HorizontalMerge = new W.HorizontalMerge { Val = W.MergedCellValues.Restart };
        }


        // The same scheme applies vertically, with Continue joining the cell above.
        if (_MergeUp == true)
        {
            oCellProperties.VerticalMerge = new W.VerticalMerge { Val = W.MergedCellValues.Continue };
        }
        else
        {
            oCellProperties.VerticalMerge = new W.VerticalMerge { Val = W.MergedCellValues.Restart };
        }

        // Middle maps to Center; a value not listed leaves no vertical alignment element.
        switch (_VerticalAlignment)
        {
            case DOCXGenerator.VerticalAlignmentTypes.Top:
                oCellProperties.TableCellVerticalAlignment = new W.TableCellVerticalAlignment { Val = W.TableVerticalAlignmentValues.Top };
                break;
            case DOCXGenerator.VerticalAlignmentTypes.Middle:
                oCellProperties.TableCellVerticalAlignment = new W.TableCellVerticalAlignment { Val = W.TableVerticalAlignmentValues.Center };
                break;
            case DOCXGenerator.VerticalAlignmentTypes.Bottom:
                oCellProperties.TableCellVerticalAlignment = new W.TableCellVerticalAlignment { Val = W.TableVerticalAlignmentValues.Bottom };
                break;
        }
        

        // Properties are passed at construction so they come before any content inside the cell.
        oCell = new W.TableCell(oCellProperties);

        foreach (Element oElement in _Elements)
        {
            oCell.Append(oElement.GetDOCX(poDOM));
        }

        oElements.Add(oCell);

        return oElements;
    }

    /// <summary>
    /// Builds the cell for the Gnostice renderer and returns either one cell or an empty list.
    /// </summary>
    public List<OpenXmlElement> GetDOCX_Gnostice(DOM poDOM)
    {
        List<OpenXmlElement> oElements = new ();
        W.TableCellProperties oCellProperties = new ();

        oCellProperties.Append();

        if (_ShadingProperties != null)
        {
            W.Shading oShading = new ()
            {
                Color = _ShadingProperties.Color,
                Fill = _ShadingProperties.Fill,
                Val = W.ShadingPatternValues.Clear,
            };
            oCellProperties.Append(oShading);
        }

        if (_WidthPercent == 0)
        {
            oCellProperties.TableCellWidth = new W.TableCellWidth { Type = W.TableWidthUnitValues.Auto };
        }
        else
        {
            // Same pct conversion as the Word builder: 33.3 percent gives 1665.
            oCellProperties.TableCellWidth = new W.TableCellWidth { Width = ((int)(System.Math.Round(_WidthPercent * 50))).ToString(), Type = W.TableWidthUnitValues.Pct };
        }

        // A ColSpan above 1 becomes a grid span, so this one cell covers that many grid columns.
        if (_ColSpan > 1)
        {
            oCellProperties.GridSpan = new W.GridSpan { Val = _ColSpan };
        }

        if (_MergeLeft == true)
        {
            oCellProperties.HorizontalMerge = new W.HorizontalMerge { Val = W.MergedCellValues.Continue };
        }
        else
        {
            oCellProperties.HorizontalMerge = new W.HorizontalMerge { Val = W.MergedCellValues.Restart };
        }


        if (_MergeUp == true)
        {
            oCellProperties.VerticalMerge = new W.VerticalMerge { Val = W.MergedCellValues.Continue };
        }
        else
        {
            oCellProperties.VerticalMerge = new W.VerticalMerge { Val = W.MergedCellValues.Restart };
        }

        switch (_VerticalAlignment)
        {
            case DOCXGenerator.VerticalAlignmentTypes.Top:
                oCellProperties.TableCellVerticalAlignment = new W.TableCellVerticalAlignment { Val = W.TableVerticalAlignmentValues.Top };
                break;
            case DOCXGenerator.VerticalAlignmentTypes.Middle:
                oCellProperties.TableCellVerticalAlignment = new W.TableCellVerticalAlignment { Val = W.TableVerticalAlignmentValues.Center };
                break;
            case DOCXGenerator.VerticalAlignmentTypes.Bottom:
                oCellProperties.TableCellVerticalAlignment = new W.TableCellVerticalAlignment { Val = W.TableVerticalAlignmentValues.Bottom };
                break;
        }
        
        // Cells merged left are left out entirely, leaving their columns to the spanning cell's
        // grid span.
        if (_MergeLeft == false)
        {
            W.TableCell oCell = new (oCellProperties);
            foreach (Element oElement in _Elements)
            {
                oCell.Append(oElement.GetDOCX(poDOM));
            }
            oElements.Add(oCell);
        }

        return oElements;
    }

    /// <summary>
    /// Dispatches on the renderer's runtime type; any renderer other than the two handled here
    /// throws.
    /// </summary>
    public override List<OpenXmlElement> GetDOCX(DOM poDOM)
    {
        List<OpenXmlElement> oElements = null;

        if (poDOM.TargetRenerer is GnosticeDOCXRenderer)
        {
            oElements = GetDOCX_Gnostice(poDOM);
        }
        else if (poDOM.TargetRenerer is WordRenderer)
        {
            oElements = GetDOCX_Word(poDOM);
        }
        else
        {
            throw new System.Exception("Rendererer nicht für TableCell implementiert!");
        }

        return oElements;
    }
}
