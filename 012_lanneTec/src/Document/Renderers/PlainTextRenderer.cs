namespace lanneTec.Document.Renderers
{
    /// <summary>
    /// Exports our document as plain formatted text.
    /// </summary>
    public sealed class PlainTextRenderer : Renderer
    {
        #region "PlainTextRenderer"
        /// <summary>
        /// Default constructor for the PlainTextRenderer class.
        /// </summary>
        public PlainTextRenderer() { }
        #endregion
    }
}
