#region "Namespace using"

#endregion

namespace lanneTec.Document.DOCXStyles
{
    /// <summary>
    /// A TableDOCXStyle is a style used to format a DOCX element containing multiple paragraphs
    /// and elements.
    /// </summary>
    public sealed class TableDOCXStyle : BaseDOCXStyleItem
    {
        #region "TableDOCXStyle"
        /// <summary>
        /// Default constructor for the TableDOCXStyle class.
        /// </summary>
        public TableDOCXStyle() { }
        #endregion
    }
}
