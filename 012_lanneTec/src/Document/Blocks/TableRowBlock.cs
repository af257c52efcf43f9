/*
 * Represents a table row that holds cell blocks and renders it as an HTML tr element, as
 * pipe-separated plain text, or as an Open XML row built by one of two builders chosen by the
 * DOM's target renderer. Before each cell renders, both builders set its width from the static
 * column size list on DOCXGenerator, indexed by the cell's position in the row, so that list must
 * hold the current table's columns. Only the Word builder writes row properties such as the header
 * flag.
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

public sealed class TableRowBlock : Block
{
    /// <summary>
    /// Affects only the Word output, where it marks the row as a header row.
    /// </summary>
    private bool _TableHeader = false;

    public bool TableHeader
    {
        get
        {
            return _TableHeader;
        }
        set
        {
            _TableHeader = value;
        }
    }

    public void AddCell(TableCellBlock poCell)
    {
        _Elements.Add(poCell);
        poCell._Parent = this;
    }

    public void AddCells(TableCellBlock[] poCells)
    {
        _Elements.AddRange(poCells);
        foreach (TableCellBlock oCell in poCells)
        {
            oCell._Parent = this;
        }
    }

    /// <summary>
    /// Cells render one indent level deeper than the row's own tr tags.
    /// </summary>
    public override string GetHTML()
    {
        int iTabs = Element._SyntaxTabRunLevel;
        Element._SyntaxTabRunLevel++;
        string sText = "";
        foreach (Element oElement in _Elements)
        {
            sText = sText + oElement.GetHTML();
        }

        string sRet = "\n" + GetSyntaxTabString(iTabs) + "<tr class=\"" + GetHTMLAttributeStyleName() + "\"" + GetHTMLTagAttributeString(" ", "") + ">" + sText + "\n" + GetSyntaxTabString(iTabs) + "</tr>";
        Element._SyntaxTabRunLevel--;
        return sRet;
    }

    public override string GetPlainText()
    {
        string sText = "";
        foreach (Element oElement in _Elements)
        {
            // A separator is appended after every cell and trimmed afterwards.
            sText = sText + oElement.GetPlainText() + "|";
        }

        // Trim strips pipes from both ends, so empty leading or trailing cells disappear: cells
        // "a", "", "" give "a||", which becomes "a".
        return sText.Trim("|".ToCharArray());
    }

    public TableRowBlock(Attribute[] poAttributes = null)
        : base(poAttributes)
    {
    }

    public TableRowBlock(TableCellBlock[] poCells, Attribute[] poAttributes = null)
        : base(poAttributes)
    {
        AddCells(poCells);
    }

    /// <summary>
    /// Builds the row for the Gnostice renderer; the foreach cast expects every element to be a
    /// TableCellBlock.
    /// </summary>
    public List<OpenXmlElement> GetDOCX_Gnostice(DOM poDOM)
    {
        List<OpenXmlElement> moElements = new ();
        W.TableRow oTable = new ();
        
        int x = 0;
        int iColit = 0;
        foreach (TableCellBlock oCell in _Elements)
        {
            // The index is the cell's position in the row, not its grid column; with a list of
            // [30, 70] and three cells, the third cell gets 0, meaning automatic width.
            if (DOCXGenerator.CurrectColumnSizePercentDefinitions.Count > iColit)
            {
                oCell.WidthPercent = DOCXGenerator.CurrectColumnSizePercentDefinitions[iColit];
            }
            else
            {
                oCell.WidthPercent = 0;
            }

            // x is reset for each cell, so a cell with ColSpan 3 gets x = 2 and is appended only
            // in the first branch; every cell is appended exactly once.
            x = 0;
            if (oCell.ColSpan > 1)
            {
                x = oCell.ColSpan-1;
                oTable.Append(oCell.GetDOCX(poDOM));
            }

            if (x == 0)
            {
                oTable.Append(oCell.GetDOCX(poDOM));
            }
            x--;
            iColit++;
        }
        moElements.Add(oTable);

        return moElements;
    }

    /// <summary>
    /// Builds the row for the Word renderer, with row properties placed before the cells.
    /// </summary>
    public List<OpenXmlElement> GetDOCX_Word(DOM poDOM)
    {
        List<OpenXmlElement> moElements = new ();
        W.TableRow oTable = new ();
        W.TableRowProperties oRowProperties = new ();
        if (_TableHeader)
        {
            // The header flag makes the row repeat at the top of each page the table spans.
            oRowProperties.Append(new W.TableHeader() );
        }
        oTable.Append(oRowProperties);

        int iColit = 0;
        foreach (TableCellBlock oCell in _Elements)
        {
            if (DOCXGenerator.CurrectColumnSizePercentDefinitions.Count > iColit)
            {
                oCell.WidthPercent = DOCXGenerator.CurrectColumnSizePercentDefinitions[iColit];
            }
            else
            {
                oCell.WidthPercent = 0;
            }
            oTable.Append(oCell.GetDOCX(poDOM));
            iColit++;
        }
        moElements.Add(oTable);

        return moElements;
    }

    /// <summary>
    /// Dispatches on the renderer's runtime type; any other renderer throws.
    /// </summary>
    public override List<OpenXmlElement> GetDOCX(DOM poDOM)
    {
        List<OpenXmlElement> moElements = null;

        if (poDOM.TargetRenerer is GnosticeDOCXRenderer)
        {
            moElements = GetDOCX_Gnostice(poDOM);
        }
        else if (poDOM.TargetRenerer is WordRenderer)
        {
            moElements = GetDOCX_Word(poDOM);
        }
        else
        {
            throw new System.Exception("Rendererer nicht für TableRow implementiert!");
        }

        return moElements;
    }
}
