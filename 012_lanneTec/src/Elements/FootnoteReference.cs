using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using lanneTec.Document;
using lanneTec.Document.Elements;

namespace lanneTec.Elements
{

    /// <summary> 
    /// <para>This element places a footnote or endnode in the source code at the point where you invoke it</para>
    /// </summary>
    /// <remarks>
    /// <para>Ensure that you use only one Footnote references per paragraph!</para>
    /// </remarks>

    public sealed class FootnoteReference : Element
    {
        // Instance fields,...

        private string _FootnoteText;
        private bool _Preserve;

        #region "Public properties"


        /// <summary>
        /// <para>The text of the footnote as a <see cref="System.String"/></para>
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="04/06/2008 12:13:25 PM">Created</revision>
        /// </revisionHistory>
        public string FootnoteText
        {
            get
            {
                return _FootnoteText;
            }
            set
            {
                _FootnoteText = value;
            }
        }

        /// <summary>
        /// <para>Indicates whether the footnote reference is to be preserved.</para>
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="04/30/2008 5:08:51 PM">Created</revision>
        /// </revisionHistory>
        public bool Preserve
        {
            get
            {
                return _Preserve;
            }
            set
            {
                _Preserve = value;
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
            // HTML output always contains only the prepared form of an empty string, so footnotes
            // are left out of HTML.
            return lanneTec.Document.Generators.HTMLGenerator.PrepareForHTML("");
        }

        /// <summary>
        /// <para>Returns the element as a <see cref="System.String"/> containing normal plain text.</para>
        /// </summary>
        /// <returns> A <see cref="System.String"/> suitable for inclusion in an normal plain text document
        ///  that represents the element.</returns>
        /// 
        /// <revisionHistory>
        /// <revision date="03/20/2008 10:23:45 AM">Created</revision>
        /// </revisionHistory>

        public override string GetPlainText()
        {
            return "";
        }


        /// <summary>
        /// <para>Public constructor. Creates an new instance of the FootnoteReference class with the values passed in as arguments.</para>
        /// </summary>
        /// 
        /// <param name="psFootnoteText"> A <see cref="System.String" /> value that represents the text of the footnote.</param>
        /// 
        /// <revisionHistory>
        ///		<revision date="04/06/2008 12:13:25 PM">Created</revision>
        /// </revisionHistory>

        public FootnoteReference(string psFootnoteText, bool pbPreserve = false)
        {
            _FootnoteText = psFootnoteText; 
            _Preserve = pbPreserve;
        }

        #endregion

        #region "Private methods"



        /// <summary>
        /// <para>Creates a new <see cref="Run" /> which contains the specific footnote</para>
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="06/17/2008 8:52:37 PM">Created</revision>
        /// </revisionHistory>
        private Run CreateFootnoteRun(DOM poDOM)
        {

            // The footnote is appended straight into the shared footnotes part of the package
            // currently being generated, so this only works while a DOCX generation pass is
            // running and that part already exists.
            MainDocumentPart poMainDocPart = lanneTec.Document.Generators.DOCXGenerator.DOCXProcessor.MainDocumentPart;

            // de most recente voetnoot bepalen
            int liFootNoteId = poMainDocPart.FootnotesPart.Footnotes.Count() + 1;

            // voetnoot element maken
            Footnote _Footnote = new Footnote();
            _Footnote.Id = liFootNoteId;

            // paragraaf element Maken
            Paragraph _Paragraph = new Paragraph();

            // het runs element
            Run _ReferenceRun = new Run();
            DocumentFormat.OpenXml.Wordprocessing.Text _FootnoteRefrence = new DocumentFormat.OpenXml.Wordprocessing.Text();

            // Stel het paragraaf element samen
            // ... stel de opmaak van de paragraaf in
            ParagraphProperties _ParagraphProperties = new ParagraphProperties();
            _ParagraphProperties.ParagraphStyleId = new ParagraphStyleId();
            // The paragraph takes its style from the style id "Funotentext", which has to exist in
            // the document's styles for the footnote text to be formatted.
            _ParagraphProperties.ParagraphStyleId.Val = "Funotentext";

            _Paragraph.Append(_ParagraphProperties);


            // ... stel de opmaak van het voetnootnummer in
            Run _RunForFootNote = new Run();

            RunProperties _RunProperties2 = new RunProperties();
            VerticalTextAlignment _VerticalTextAlignment = new VerticalTextAlignment();
            _VerticalTextAlignment.Val = VerticalPositionValues.Superscript;

            _RunProperties2.Append(_VerticalTextAlignment);
            _RunForFootNote.Append(_RunProperties2);


            // ... stel het voetnoot nummer in

            DocumentFormat.OpenXml.Wordprocessing.Text _FootNoteNumber = new DocumentFormat.OpenXml.Wordprocessing.Text((liFootNoteId - lanneTec.Document.Generators.DOCXGenerator.FootnotesOffsetWorkaround).ToString() + " ");   //zodat er een witruimte ontstaat als afscheider met de voetnoot
            // Space is set to preserve so that the trailing space survives in the output.
            _FootNoteNumber.Space = SpaceProcessingModeValues.Preserve;

            _RunForFootNote.Append(_FootNoteNumber);

            _Paragraph.Append(_RunForFootNote);

            // ... stel de opmaak van de paragraaf in
            if (poDOM.TargetRenerer is Document.Renderers.GnosticeDOCXRenderer)
            {
                // Only for the Gnostice renderer, text longer than 160 characters is cut to its
                // first 150 characters plus "...", so the result is 153 characters long. Text of
                // 151 to 160 characters is passed through unchanged. A null FootnoteText throws
                // here.
                if (_FootnoteText.Length > 160)
                {
                    _FootnoteRefrence.Text = _FootnoteText.Substring(0, 150) + "...";

                }
                else
                {
                    _FootnoteRefrence.Text = _FootnoteText;

                }
            }
            else
            {
                _FootnoteRefrence.Text = _FootnoteText;
            }

            _ReferenceRun.Append(_FootnoteRefrence);

            // de run aan de paragraaf toevoegen
            _Paragraph.Append(_ReferenceRun);

            // de paragraaf toevoegen aan de voetnoot
            _Footnote.Append(_Paragraph);

            // de voetnoot appenden aan het document
            poMainDocPart.FootnotesPart.Footnotes.Append(_Footnote);

            // The run returned here carries only the superscript reference mark. The footnote body
            // has already been added to the document as a side effect.
            Run oFootNoteRefRun = CreateFootnoteReferenceRun(liFootNoteId);



            return oFootNoteRefRun;
        }



        /// <summary>
        /// <para>Creates a new <see cref="Run" /> element containing the DOCX specific representation of a footnote reference</para>
        /// </summary>  
        /// <returns>A <see cref="Run" /> element.</returns>
        /// <revisionHistory>
        /// <revision date="04/06/2008 12:36:46 PM">Created</revision>
        /// </revisionHistory>
        private Run CreateFootnoteReferenceRun(int liFootnodeID)
        {

            // de voetnoot plaats maken
            DocumentFormat.OpenXml.Wordprocessing.FootnoteReference _FootnoteReference = new DocumentFormat.OpenXml.Wordprocessing.FootnoteReference();
            // ... bijbehorend voetnoot nummer
            _FootnoteReference.Id = liFootnodeID;

            // het Run element maken
            Run _ReferenceRun = new Run();

            // ... de opmaak instellen
            RunProperties _RunProperties = new RunProperties();

            VerticalTextAlignment _VerticalTextAlignment = new VerticalTextAlignment();
            _VerticalTextAlignment.Val = VerticalPositionValues.Superscript;

            _RunProperties.Append(_VerticalTextAlignment);


            // het voetnoot element toevoegen aan de run
            _ReferenceRun.Append(_RunProperties);
            // The properties must come before the reference inside the run, so this append order
            // matters.
            _ReferenceRun.Append(_FootnoteReference);

            return _ReferenceRun;


        }


        #endregion


        #region "Out of band type implementations"

        /// <summary>
        /// <para>Returns the element as a <see cref="List"/> of <see cref="OpenXmlElement"/> items containing DOCX code suitable for inclusion in a DOCX represenation of a document.</para>
        /// </summary>
        /// <returns>A <see cref="List" /> of <see cref="OpenXmlElement" /> objects with DOCX code representing the element.</returns> 
        /// <remarks>
        /// <para>Must be public because it is an override of the <see cref="Element" /> implementation and it only protected there. 
        /// In many areas the code uses the interface of element directly.</para>
        /// </remarks>
        /// <revisionHistory>
        /// <revision date="08/15/2008 12:38:18 AM">Added</revision>
        /// </revisionHistory> 
        public override List<OpenXmlElement> GetDOCX(DOM poDOM)
        {
            // Each call adds another footnote to the document, so calling this twice for the same
            // element produces two footnotes.
            return new List<OpenXmlElement>() { CreateFootnoteRun(poDOM) };

        }

        #endregion

    }
}
