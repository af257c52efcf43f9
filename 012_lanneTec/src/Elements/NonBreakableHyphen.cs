using System.Collections.Generic;
using DocumentFormat.OpenXml;
using lanneTec.Document;
using Word = DocumentFormat.OpenXml.Wordprocessing;

namespace lanneTec.Elements
{
    /// <summary> 
    /// <para>This element creates a hyphen which cannot not be changed into a Softhyphen during the 
    /// hyphenation pass in the <see cref="Contents"/>'s <see cref="Document.Presenter" /> pass.</para>
    /// </summary> 
    /// <revisionHistory>
    /// <revision date="05/09/2012 4:28:03 AM">Created</revision>
    /// </revisionHistory>
    public sealed class NonBreakableHyphen : Document.Elements.Element
    {

        /// <summary>
        /// <para>Returns the hyphen of above.</para>
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="07/18/2009 9:44:12 AM">Created</revision>
        /// </revisionHistory>
        public override string GetHTML()
        {
            // A plain hyphen is written in HTML and text output, so the non-breaking rule applies
            // only to DOCX.
            return "-";
        }

        /// <summary>
        /// <para>Returns the hyphen of above.</para>
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="07/18/2009 9:44:12 AM">Created</revision>
        /// </revisionHistory>
        public override string GetPlainText()
        {
            return "-";
        }
     
        /// <summary> 
        /// <para>Creates the OOXML equivalent of the above.</para>
        /// </summary> 
        /// <revisionHistory> 
        /// <revision date="08/13/2008 11:09:51 AM">Created</revision>
        /// </revisionHistory>
        public override List<OpenXmlElement> GetDOCX(DOM poDOM)
        {
            List<OpenXmlElement> poResult = new List<OpenXmlElement>();

            // In the DOCX output the hyphen becomes a NoBreakHyphen inside a run of its own, so
            // the line never breaks at it. In HTML and plain text it is an ordinary "-" with
            // nothing to stop a break there.
            poResult.Add(new Word.Run(new DocumentFormat.OpenXml.Wordprocessing.NoBreakHyphen()));

            return poResult;
        }
    }
}
