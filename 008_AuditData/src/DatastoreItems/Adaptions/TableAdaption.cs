/*
 * Describes a table block as plain data. TableAdaption wraps a CustomTable, which holds columns
 * with widths and rows; each row holds cells with a value, a style, a justification and merge
 * flags. Justification uses the DOCXGenerator JustificationTypes enum, brought in by the static
 * using. Nothing here checks that rows have as many cells as there are columns, or that a merge
 * flag points at an existing neighbour.
 */
using System;
using System.Collections.Generic;
using System.Security.Policy;
using static lanneTec.Document.Generators.DOCXGenerator;

namespace AuditData.DatastoreItems.Adaptions
{
    [Serializable()]
    public sealed class TableAdaption : BaseDocumentAdaption
    {
        /// <summary>
        /// Starts null until a CustomTable is assigned.
        /// </summary>
        CustomTable _CustomTable;
        public CustomTable CustomTable
        {
            get
            {
                return _CustomTable;
            }
            set
            {
                _CustomTable = value;
            }
        }
        public TableAdaption()
        {
        }
    }


    public class CustomTable
    {
        /// <summary>
        /// Columns and Rows start as empty lists. XmlSerializer writes these public fields just as
        /// it writes public read/write properties.
        /// </summary>
        public List<CustomColumn> Columns = new List<CustomColumn>();
        public List<CustomRow> Rows = new List<CustomRow>();
        public double TotalWidthPercentage = 100;
        public string Stylename = "";
    }

    public class CustomColumn
    {
        /// <summary>
        /// WidthPercentage is a double and ControlWidth an int, and both default to 0.
        /// </summary>
        public double WidthPercentage;
        public int ControlWidth;
    }

    public sealed class CustomRow
    {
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

        /// <summary>
        /// Starts as an empty list on a new row.
        /// </summary>
        public List<CustomCell> Cells = new List<CustomCell>();
        private bool _TableHeader;
    }

    public class CustomCell
    {
        public JustificationTypes Justification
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

        public string StyleName
        {
            get
            {
                return _StyleName;
            }
            set
            {
                _StyleName = value;
            }
        }

        /// <summary>
        /// MergeLeft and MergeUp are independent flags that are stored as given, and both default
        /// to false.
        /// </summary>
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

        public string Value
        {
            get
            {
                return _Value;
            }
            set
            {
                _Value = value;
            }
        }

        /// <summary>
        /// StyleName starts as an empty string while Value starts null, so readers meet two
        /// different empty states.
        /// </summary>
        private string _StyleName = "";
        private JustificationTypes _Justification;
        private bool _MergeLeft;
        private bool _MergeUp;
        private string _Value;
    }
}
