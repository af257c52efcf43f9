#region "Using namespace"


using 
    DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;

using lanneTec;
using lanneTec.Document.Containers;

#endregion

namespace lanneTec.Document.Renderers
{
    /// <summary>
    /// Exports our document as Microsoft word compatible .doc files.
    /// </summary>
    public sealed class GnosticeDOCXRenderer : Renderer
    {
        #region "GnosticeDOCXRenderer"
        /// <summary>
        /// Default constructor for the GnosticeDOCXRenderer class.
        /// </summary>
        public GnosticeDOCXRenderer() {}
        #endregion
    }
}
