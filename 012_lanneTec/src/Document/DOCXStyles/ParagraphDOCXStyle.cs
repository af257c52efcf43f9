#region "Namespace using"

#endregion

namespace lanneTec.Document.DOCXStyles
{
    /// <summary>
    /// A ParagraphDOCXStyle is a style used to format a DOCX element containing multiple paragraphs
    /// and elements.
    /// </summary>
    public sealed class ParagraphDOCXStyle : BaseDOCXStyleItem
    {
        /// <summary>
        /// Null means no shading for the paragraph style.
        /// </summary>
        public ShadingDOCXProperties? ShadingProperties;

        #region "ParagraphDOCXStyle"
        /// <summary>
        /// Default constructor for the ParagraphDOCXStyle class.
        /// </summary>
        public ParagraphDOCXStyle() {}
        #endregion
    }
}
