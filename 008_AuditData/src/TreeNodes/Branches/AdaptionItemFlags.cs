namespace AuditData.TreeNodes.Branches
{
    /// <summary>
    /// Holds the flags of an adaption item.
    /// </summary>
    public sealed class AdaptionItemFlags
    {
        /// <summary>
        /// Backing field; false by default, so the node's output is shown.
        /// </summary>
        private bool _HideInDocumentFlag;

        /// <summary>
        ///             <para>If hide in document flag is TRUE,  than the output of these node is hided</para>
        /// </summary>
        public bool HideInDocumentFlag
        {
            get { return _HideInDocumentFlag; }
            set { _HideInDocumentFlag = value; }
        }
    }
}
