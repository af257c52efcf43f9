#region "Namespace using"


using 
    DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;

#endregion

namespace lanneTec.Document.Renderers
{
    /// <summary>
    /// Exports our document as Microsoft word compatible .doc files.
    /// </summary>
    public sealed class WordRenderer : Renderer
    {
		#region "Word Renderer"
        /// <summary>
        /// Default constructor for the WordRenderer class.
        /// </summary>
        public WordRenderer() {}
		#endregion
    }
}
