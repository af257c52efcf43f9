#region "Using namespace"

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;

#endregion

namespace lanneTec.Document.DOCXStyles
{
    /// <summary>
    /// Subclasses can be used as Styles (such as for paragraphs, tables, cells, etc.) for use with DOCX Renderer
    /// </summary>
    public abstract class BaseDOCXStyleItem
    {
        /// <summary>
        /// Free text; nothing here checks it against the listed kinds.
        /// </summary>
        public string? Type;       // Character, Word, Cell, Table
        public string? Name;
        public string? ID;
        /// <summary>
        /// Holds the ID of another style item this one builds on; a null or missing match is not
        /// checked here.
        /// </summary>
        public string? BasedOnID;

        protected BaseDOCXStyleItem()
        {

        }
    }
}
