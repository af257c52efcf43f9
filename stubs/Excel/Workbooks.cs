// Stand-in for the outside Excel interop library (Microsoft.Office.Interop.Excel). Excel is a host program: these are
// only the interfaces its callers use. An instance comes from Excel itself (started through the ProgID
// "Excel.Application"), here from its stand-in ApplicationClass. Members that return Excel objects untyped give
// `dynamic`, as embedded interop types do.
namespace Microsoft.Office.Interop.Excel
{
    public interface Application
    {
        Workbooks Workbooks { get; }
        bool Visible { get; set; }
        bool DisplayAlerts { get; set; }
        void Quit();
    }

    public interface Workbooks
    {
        Workbook Open(string Filename);
    }

    public interface Workbook
    {
        Sheets Sheets { get; }
        Sheets Worksheets { get; }
        string Title { get; set; }
        void SaveAs(object Filename);
        void Close(object SaveChanges);
    }

    public interface Sheets
    {
        dynamic this[object Index] { get; }
    }

    public interface Worksheet
    {
        Range Cells { get; }
        Range get_Range(object Cell1, object Cell2);
        dynamic ChartObjects(object Index);
    }

    public interface Range
    {
        Range this[object RowIndex, object ColumnIndex] { get; }
        object Value { get; set; }
    }
}
