/*
 * Holds table row blocks and renders them as HTML markup, plain text or an Open XML Wordprocessing
 * table. Each renderer raises the shared static Element._TableRunLevel before rendering its rows
 * and lowers it afterwards, and GetHTML does the same with _SyntaxTabRunLevel. GetDOCX writes this
 * table's width percent and column percentages into static DOCXGenerator fields before its rows
 * are rendered. Rows added through AddRow or AddRows get this table as their _Parent.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;
using lanneTec.Document.Elements;
using lanneTec.Document.Generators;
using lanneTec.Document.Generators.Attributes;
using System;
using System.Collections.Generic;
using System.Linq;
using Xdoc = System.ComponentModel;
using Attribute = lanneTec.Document.Generators.Attributes.Attribute;

namespace lanneTec.Document.Blocks
{
  public sealed class TableBlock : Block
  {
    /// <summary>
    /// One entry per grid column, each a percentage of the table width; GetDOCX throws when the
    /// list is empty.
    /// </summary>
    public List<double> ColumnSizePercentDefinitions = new List<double>();
    /// <summary>
    /// Percent of the printable width; the default of 100 becomes "5000" in GetDOCX, since Open XML
    /// pct widths count fiftieths of a percent.
    /// </summary>
    private int _TableTotalWidthPercent = 100;

    public int TableTotalWidthPercent
    {
      get { return _TableTotalWidthPercent; }
      set { _TableTotalWidthPercent = value; }
    }

    public TableBlock(Attribute[] poAttributes = null) : base(poAttributes)
    {
    }
    public TableBlock(TableRowBlock[] poRows, Attribute[] poAttributes = null) : base(poAttributes)
    {
      AddRows(poRows);
    }

    public void AddRow(TableRowBlock poRow)
    {
      _Elements.Add(poRow);
      // Back-link from the row to its table, set along with the list entry so both stay in step.
      poRow._Parent = this;
    }

    public void AddRows(TableRowBlock[] poRows)
    {
      _Elements.AddRange(poRows);
      foreach (TableRowBlock loRow in poRows)
        loRow._Parent = this;
    }

    /// <summary>
    /// Builds a fixed two-row, three-column sample with hard-coded cells; the block's own rows only
    /// decide how many GridColumns are added.
    /// </summary>
    public DocumentFormat.OpenXml.Wordprocessing.Table GenerateTestTable()
    {
      // Create an empty table.   
      Table table = new Table();

      // Create a TableProperties object and specify its table style.    
      DocumentFormat.OpenXml.Wordprocessing.TableProperties tableProperties1 = new DocumentFormat.OpenXml.Wordprocessing.TableProperties(new DocumentFormat.OpenXml.Wordprocessing.TableStyle() { Val = "Tabellenraster" });

      TableGrid tableGrid = new TableGrid();

      if (_Elements.Count > 0)
      {
        // The first element must be a Block whose children are all TableCellBlock, or the casts
        // throw InvalidCastException.
        foreach (Element loElementColTemplate in ((Block)_Elements[0])._Elements)
        {
          TableCellBlock loFirstRowTableCell = (TableCellBlock)loElementColTemplate;
          tableGrid.Append(new GridColumn() );
        }
      }
      else
      {
        // An empty table is rejected before any rows are built.
        throw (new Exception("Keine Zeilen in der Tabelle definiert. Breite der Tabelle kann nicht ermittelt werden!"));
      }

      // Create a row.
      TableRow tr = new TableRow();

      // Create a cell.
      TableCell tc1 = new TableCell(new TableCellProperties(new TableCellWidth() { Width = "500" }));

      // Create a cell.   
      tc1.Append(new Paragraph(new Run(new Text("Hallo"))));    
      TableCell tc2 = new TableCell(new TableCellProperties(new TableCellWidth() { Width = "500" }));
      tc2.Append(new Paragraph());
      TableCell tc3 = new TableCell(new TableCellProperties(new TableCellWidth() { Width = "500" }));
      tc3.Append(new Paragraph()); 

      // Append the table cell to the table row.
      tr.Append(tc1);
      tr.Append(tc2);
      tr.Append(tc3);

      // Create a second row.
      TableRow tr2 = new TableRow();

      // Create three cells for the second row.
      TableCell tc4 = new TableCell(new TableCellProperties(new TableCellWidth() ));
      tc4.Append(new Paragraph());
      TableCell tc5 = new TableCell(new TableCellProperties(new TableCellWidth() ));
      tc5.Append(new Paragraph());
      TableCell tc6 = new TableCell(new TableCellProperties(new TableCellWidth() ));
      tc6.Append(new Paragraph());
      // Append the table cells to the row.
      tr2.Append(tc4);
      tr2.Append(tc5);
      tr2.Append(tc6);


      // Append the table row to the table.
      table.Append(tableProperties1);
      // Properties, then grid, then rows is the child order Open XML expects inside a table.
      table.Append(tableGrid);
      table.Append(tr);
      table.Append(tr2);
      return table;
    }

    public override string GetHTML()
    {
      // The level is saved before the increment, so the table tags sit at the outer indent while
      // the rows are indented one level deeper.
      int lSTRL = Element._SyntaxTabRunLevel;
      Element._SyntaxTabRunLevel++;
      Element._TableRunLevel++;
      string lsElements = "";
      foreach (Element loElement in _Elements)
      { lsElements += loElement.GetHTML(); }

      string lsHTML = "\n" + GetSyntaxTabString(lSTRL) + "<table class=\"" + GetHTMLAttributeStyleName() + "\"" + GetHTMLTagAttributeString(" ", "") + ">" +
      lsElements +
      "\n" + GetSyntaxTabString(lSTRL) + "</table>";
      Element._SyntaxTabRunLevel--;
      Element._TableRunLevel--;
      return lsHTML;
    }
    public override string GetPlainText()
    {
      Element._TableRunLevel++;
      string lsElements = "";
      foreach (Element loElement in _Elements)
      { lsElements += loElement.GetPlainText() + "\n"; }

      string lsPlainText="\n"+lsElements;

        Element._TableRunLevel--;
      return lsPlainText;
    }

    public override List<OpenXmlElement> GetDOCX(DOM poDOM)
    {
      Element._TableRunLevel++;

      List<OpenXmlElement> loOxElements = new List<OpenXmlElement>();
      DOCXGenerator.CurrentCalcTablePercent = _TableTotalWidthPercent;
      //Set Table Width!
      DocumentFormat.OpenXml.Wordprocessing.TableWidth ltblWidth = new DocumentFormat.OpenXml.Wordprocessing.TableWidth();
      // Example: TableTotalWidthPercent 80 gives 80 * 50 = "4000", read as 80 percent.
      ltblWidth.Width = (DOCXGenerator.CurrentCalcTablePercent * 50L).ToString();
      ltblWidth.Type = DocumentFormat.OpenXml.Wordprocessing.TableWidthUnitValues.Pct;
      var loTableProperties = new TableProperties(new DocumentFormat.OpenXml.Wordprocessing.TableStyle() { Val = GetDOCXAttributeStyleName() }, ltblWidth, new DocumentFormat.OpenXml.Wordprocessing.TableLayout() { Type = TableLayoutValues.Autofit });

      var lOxTbl = new Table(loTableProperties);
      // The static field then refers to this table's own list instance, not a copy.
      DOCXGenerator.CurrectColumnSizePercentDefinitions= ColumnSizePercentDefinitions;
      if (DOCXGenerator.CurrectColumnSizePercentDefinitions.Count > 0)
      {
        TableGrid grid = new TableGrid();
        foreach(double ldeSizeDef in DOCXGenerator.CurrectColumnSizePercentDefinitions)
        {
          // Column width in DXA is printable width / 100 * table percent / 100 * column percent.
          // Example: a printable width of 9000, a table percent of 80 and a column of 25 give 90 *
          // 0.8 * 25 = 1800. The widths only add up to the table width when the percentages sum to
          // 100.
          grid.Append(new GridColumn() {Width= ((int)Math.Round(DOCXGenerator.CurrentPrintableWidthDXA() / 100d * DOCXGenerator.CurrentCalcTablePercent / 100d * ldeSizeDef)).ToString()});
        }

        lOxTbl.AppendChild<TableGrid>(grid);
      }
      else
      {
        // Unlike GenerateTestTable, the column count comes from ColumnSizePercentDefinitions, so a
        // table with rows but no definitions still throws.
        throw (new Exception("Keine Spalten in der Tabelle definiert. Breite der Tabelle kann nicht ermittelt werden!"));
      }

      //Get Table Elements
      foreach (Element loElement in _Elements)
      { lOxTbl.Append(loElement.GetDOCX(poDOM));}

      // The whole table is returned as a single-element list.
      loOxElements.Add(lOxTbl);      

      // The level goes back down only after all rows are rendered, so the rows see it raised.
      Element._TableRunLevel--;
      return loOxElements;
    }
  }
}
