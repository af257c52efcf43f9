using System.Collections.Generic;
using DocumentFormat.OpenXml;
using lanneTec.Document;
using Word = DocumentFormat.OpenXml.Wordprocessing;

namespace lanneTec.Elements
{
    /// <summary> 
    /// <para>This element creates a Softhyphen, a place where words can be mangly by a poet or hyphenated during the 
    /// hyphenation phase of the <see cref="Contents"/>'s <see cref="Document.Presenter" /> pass.</para>
    /// </summary> 
    /// <revisionHistory>
    /// <revision date="05/09/2012 4:28:03 AM">Created</revision>
    /// </revisionHistory>
    public sealed class SoftHyphen : lanneTec.Document.Elements.Element
    { 
        /// <summary>
        /// <para>Returns an empty string which is ok for HTML and SGML output</para>
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="05/09/2012 5:24:38 AM">Created</revision>
        /// </revisionHistory>
        public override string GetHTML()
        {
            // A soft hyphen leaves nothing in HTML output, so words that contain it are written
            // unbroken.
            return "";
        }

        /// <summary>
        /// <para>Returns an empty string which is ok for HTML and SGML output</para>
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="05/09/2012 5:24:38 AM">Created</revision>
        /// </revisionHistory>
        public override string GetPlainText()
        {
            return "";
        }

        /// <summary>
        /// <para>Maps onto the OOXML Softhyphen element.</para>
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="05/09/2012 4:29:32 AM">Created</revision>
        /// </revisionHistory>
        public override List<OpenXmlElement> GetDOCX(DOM poDOM)
        {
            List<OpenXmlElement> poResult = new List<OpenXmlElement>();
   
            // The DOCX soft hyphen is placed in a run of its own, which lets the word processor
            // decide where to hyphenate.
            poResult.Add(new Word.Run(new DocumentFormat.OpenXml.Wordprocessing.SoftHyphen()));
            
            return poResult;
        }
    }
}
