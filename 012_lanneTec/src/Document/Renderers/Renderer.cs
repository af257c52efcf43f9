#region "Namespace using"

#endregion

namespace lanneTec.Document.Renderers
{
    #region "Renderer"
    /// <summary>
    /// Base for every output renderer; it has no render methods of its own.
    /// </summary>
    public abstract class Renderer
    {
        /// <summary>
        /// Public field with no default, so it is false unless a caller sets it.
        /// </summary>
        public bool UseRenderersChapterNumbering;

        #region "Renderer"
        /// <summary>
        /// Default constructor for the Renderer class.
        /// </summary>
        protected Renderer() 
        {
        }
		#endregion
    }
    #endregion
}
