using System;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;
using lanneTec.Document;
using lanneTec.Document.Elements;

namespace lanneTec.Elements
{

    /// <summary> 
    /// <para>This element places a named point of reference within a DOM. This can be used by you to later refer to
    /// object in the document by means of an <see cref="URIReference">reference</see> using an URI containing a # formed reference.</para>
    /// </summary>
    public sealed class Bookmark : Element
    {
        // Instance fields,...

        private string _BookmarkId;

        #region "Public properties"


        /// <summary>
        /// <para>The name of the bookmark that is being defined as a <see cref="System.String"/></para>
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="04/06/2008 12:13:25 PM">Created</revision>
        /// </revisionHistory>
        public string BookmarkId
        {
            get
            {
                return _BookmarkId;
            }
            set
            {
                _BookmarkId = value;
            }
        }

        #endregion

        #region "Public methods"


        /// <summary>
        /// <para>Returns the element as a <see cref="System.String"/> containing HTML.</para>
        /// </summary>
        /// <returns> A <see cref="System.String"/> containing HTML suitable for inclusion in an HTML document
        ///  that represents the element.</returns>
        /// 
        /// <revisionHistory>
        /// <revision date="03/20/2008 10:23:45 AM">Created</revision>
        /// </revisionHistory>

        public override string GetHTML()
        {
            // The id goes into the anchor only after HTML preparation, so characters that need
            // escaping cannot break the attribute.
            return "<a id=\"" + lanneTec.Document.Generators.HTMLGenerator.PrepareForHTML(_BookmarkId) + "\"></a>";
        }

        /// <summary>
        /// <para>Returns the element as a <see cref="System.String"/> containing PlainText.</para>
        /// </summary>
        /// <returns> A <see cref="System.String"/> suitable for inclusion in an PlainText document
        ///  that represents the element.</returns>
        /// 
        /// <revisionHistory>
        /// <revision date="03/20/2008 10:23:45 AM">Created</revision>
        /// </revisionHistory>

        public override string GetPlainText()
        {
            // Bookmarks are invisible, so they add nothing to plain text.
            return "";
        }


        /// <summary>
        /// <para>Public constructor. Creates an new instance of the Bookmark class with the values passed in as arguments.</para>
        /// </summary>
        /// 
        /// <param name="psBookmarkId"> A <see cref="System.String" /> value that represents the name of the bookmark.</param> 
        /// 
        /// <revisionHistory>
        ///		<revision date="04/06/2008 12:13:25 PM">Created</revision>
        /// </revisionHistory>


        public Bookmark(string psBookmarkId)
        {
            _BookmarkId = psBookmarkId;
        }

        #endregion

        #region "Out of band type implementations"

        /// <summary>
        /// <para>Returns the element as a list of <see cref="OpenXmlElement"/> items, a bookmark start and a bookmark end, suitable for inclusion in a DOCX represenation of a document.</para>
        /// </summary>
        /// <returns>A list of <see cref="OpenXmlElement" /> objects with DOCX code representing the element.</returns> 
        /// <remarks>
        /// <para>Must be public because it is an override of the <see cref="Element" /> implementation and it only protected there. 
        /// In many areas the code uses the interface of element directly.</para>
        /// </remarks>
        /// <revisionHistory>
        /// <revision date="08/15/2008 12:38:18 AM">New</revision> 
        /// </revisionHistory>
        public override System.Collections.Generic.List<DocumentFormat.OpenXml.OpenXmlElement> GetDOCX(DOM poDOM)
        {
            // Unique IDs...
            System.Collections.Generic.List<DocumentFormat.OpenXml.OpenXmlElement> poResult = new System.Collections.Generic.List<DocumentFormat.OpenXml.OpenXmlElement>();

            // A fresh GUID pairs the start with its end. The id changes on every call, so repeated
            // generation of the same document never gives the same ids.
            string psUUID = Guid.NewGuid().ToString();

            // Name holds the caller's bookmark id, which is the name links refer to. Id only ties
            // the start and end together.
            BookmarkStart bmStart = new BookmarkStart() { Name = _BookmarkId, Id = psUUID};
  
            BookmarkEnd bmEnd = new BookmarkEnd()
            {
                Id = psUUID
            };

            // Start and end are added next to each other, so the bookmark marks a point and spans
            // no content.
            poResult.Add(bmStart);
            poResult.Add(bmEnd);

            return poResult;

        }

        #endregion

    }
}
