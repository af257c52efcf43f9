#region "Namespace using"

#endregion

namespace lanneTec.Document.DOCXStyles
{
    /// <summary>
    /// A CharacterDOCXStyle is a style used to format a DOCX element
    /// </summary>
    public sealed class CharacterDOCXStyle : BaseDOCXStyleItem
    {
        #region "CharacterDOCXStyle"
        /// <summary>
        /// Default constructor for the CharacterDOCXStyle class.
        /// </summary>
        public CharacterDOCXStyle() { }
        #endregion
    }
}
