using System;
using System.Collections.Generic;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;
using lanneTec.Document;
using lanneTec.Document.Elements;
using lanneTec.Document.Generators;
using lanneTec.Document.Generators.Attributes;
using A = DocumentFormat.OpenXml.Drawing;
using DW = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using PIC = DocumentFormat.OpenXml.Drawing.Pictures;

namespace lanneTec.Elements
{

    /// <summary> 
    /// Represents an image on the page.
    /// </summary> 
    public sealed class Image : StyleableElement
    {
        // Instance fields,...

        private string _AlternateText = "";
        private string _Filename = "0";
        private double _WidthPercent = 100;

        #region "Public properties"
        /// <summary>
        /// <para>The alternate text displayed where the image should have been, for example in text browsers and slow linux systems.</para>
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="04/06/2008 12:13:25 PM">Created</revision>
        /// </revisionHistory>
        public string AlternateText
        {
            get
            {
                return _AlternateText;
            }
            set
            {
                _AlternateText = value;
            }
        }

        /// <summary>
        /// <para>The mapped location on disk where the image can be found. No URI's are permitted per now.</para>
        /// </summary> 
        public string Filename
        {
            get
            {
                return _Filename;
            }
            set
            {
                _Filename = value;
            }
        }

        /// <summary>
        /// <para>Percentage of available width to use for this image.</para>
        /// </summary> 
        /// <revisionHistory>
        /// <revision date="04/06/2008 12:13:25 PM">Created</revision>
        /// </revisionHistory>
        public double WidthPercent
        {
            get
            {
                return _WidthPercent;
            }
            set
            {
                _WidthPercent = value;
            }
        }

        #endregion

        #region "Public methods"


        /// <summary>
        /// <para>Yep, may also be used to represent an image as a <see cref="System.String"/> containing HTML IMG code</para> 
        /// </summary>
        /// <revisionHistory>
        /// <revision date="03/20/2008 10:23:45 AM">Created</revision>
        /// </revisionHistory>
        public override string GetHTML()
        {
            string psImageFile;
            // this catches absolute and relative-to-drive-x URLs
            if (_Filename.IndexOf(":/") == 1)
            {
                psImageFile = " src=\"file:///" + _Filename + "\"";
            }
            else
            {
                // we assume that it is a node URL in the DOM, not an URL from the web.
                psImageFile = " src=\"" + _Filename + "\"";
            }


            return "<img class=\""  + GetHTMLAttributeStyleName() + "\"" +
                psImageFile + GetHTMLTagAttributeString(" ", "") + " width=\"" + _WidthPercent + "%\">";
        }

        /// <summary>
        /// <para>Returns the element as a <see cref="System.String"/> containing PlainText.</para>
        /// </summary>
        /// <returns> A <see cref="System.String"/> suitable for inclusion in PlainText output 
        /// documents that represents the element.</returns> 
        /// <revisionHistory>
        /// <revision date="03/20/2008 10:23:45 AM">Created</revision>
        /// <revision date="07/18/2009 9:50:40 AM">Added Alt text tonodag out into the plaintext. Should really contain the path to teh image as well (in cenralized form).</revision>
        /// </revisionHistory>
        public override string GetPlainText()
        {
            string psResult = null;

            // The null check is already covered by IsNullOrEmpty. Empty alternate text falls back
            // to showing the filename.
            if (AlternateText != null && !String.IsNullOrEmpty(AlternateText))
            {
                psResult = "\n" + AlternateText + "\n";
            }
            else
            {
                psResult = "\n<image:" + _Filename + ">\n";

            }
            // Getting the plain text deletes the image file from disk whenever it exists. Once
            // this has run, GetDOCX fails for the same element because it needs the file.
            if (System.IO.File.Exists(Filename))
            {
                System.IO.File.Delete(Filename);
            }

            return psResult;
        }

        /// <summary>
        /// <para>Public constructor. Also used by <see cref="lanneTec.Document.Generators.HTMLGenerator"/> when creating an HTML version of the same DOM in memoyr when renderiung
        /// a <see cref="lanneTec.Document.Renderers.MobileWebTableNavigationHTMLRenderer">mobile web document</see> to instruct the document where to find the imoage and what text to display if the image is not available.</para>
        /// <para>Creates an new instance of the Image class with the values passed in as arguments.</para>
        /// </summary>
        /// 
        /// <param name="psFilename"> A <see cref="System.String" /> value that represents the filename of the image.</param>
        /// <param name="psAlternateText"> A <see cref="System.String" /> value that represents the Alternate text of the image,to be used if the image is not viewable, so 
        /// don't necessarily use alt="Footnote symbol" please.</param>
        /// <param name="poAttributes"> An array of <see cref="Attribute" /> objects containing zero or more attributes designated to extend this element.</param>
        public Image(string psFilename, string psAlternateText, Document.Generators.Attributes.Attribute[] poAttributes = null)
            : base(poAttributes)
        {

            _Filename = psFilename;
            _AlternateText = psAlternateText;
        }

        /// <summary>
        /// <para>Public constructor. Also used by <see cref="lanneTec.Document.Generators.HTMLGenerator"/>
        /// when creating an HTML version of the same DOM in memoyr when renderiung
        /// a <see cref="lanneTec.Document.Renderers.MobileWebTableNavigationHTMLRenderer">mobile web document</see> 
        /// to instruct the document where to find the image and what text to display if the image is not available.</para>
        /// <para>Creates an new instance of the Image class with the values passed in as arguments.</para>
        /// </summary>
        /// 
        /// <param name="psFilename"> A <see cref="System.String" /> value that represents the filename of the image.</param>
        /// <param name="psAlternateText"> A <see cref="System.String" /> value that represents the Alternate text of the image,to be used if the image is not viewable, so 
        /// don't necessarily use alt="Footnote symbol" please.</param>
        /// <param name="pdWidthPercent"> A <see cref="System.Double" /> with the size in percent of the actual available horizontal document size.</param>
        /// <param name="poAttributes"> An array of <see cref="Attribute" /> objects containing zero or more attributes designated to extend this element.</param>
        /// 
        /// <revisionHistory>
        ///		<revision date="04/06/2008 12:13:25 PM">Created</revision>
        /// </revisionHistory>

        public Image(string psFilename, string psAlternateText, double pdWidthPercent, Document.Generators.Attributes.Attribute[] poAttributes = null)
            : base(poAttributes)
        {

            _Filename = psFilename;
            _WidthPercent = pdWidthPercent;
            _AlternateText = psAlternateText;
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
            List<OpenXmlElement> poResult = new List<OpenXmlElement>();

            long liWidth = 0;
             long liHeight = 0;

            // The file is opened with shared read access and closed before it is added to the
            // package, which reads it again.
            using (System.IO.FileStream oStreamForImage = new System.IO.FileStream(this.Filename, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read))
            using (System.Drawing.Image poImage = System.Drawing.Image.FromStream(oStreamForImage))
            {
                long liNewWidth = 0,
                    liNewHeight = 0;

                int liImageWidth = poImage.Width;
                int liImageHeight = poImage.Height;

                // These sizes both use the printable width. Only their ratio is used below, so
                // scaling both by the same factor does not change the aspect ratio.
                liNewWidth = (long)Math.Round(liImageWidth * DOCXGenerator.CurrentPrintableWidthDXA() / poImage.HorizontalResolution);
                liNewHeight = (long)Math.Round(liImageHeight * DOCXGenerator.CurrentPrintableWidthDXA() / poImage.VerticalResolution);

                // we need to size the image first...
                int liPrintableWidthDXA = DOCXGenerator.CurrentPrintableWidthDXA();

                // Converts the printable width from twentieths of a point to EMUs, at 914400 per
                // inch and 72 points per inch. For example, 9000 DXA is 450 points, which is
                // 5715000 EMU.
                liWidth = (long)Math.Round(
                    (liPrintableWidthDXA / 20d)
                    * 914400d
                    / 72d);

                 
                // The height comes from the pixel aspect ratio corrected for each axis's DPI, so
                // the image always fills the full width before the percentage is applied. An image
                // 0 pixels wide divides by zero here.
                double ldScale = liNewHeight / (double)liNewWidth;
                 
                liHeight = (long)Math.Round(liWidth * ldScale);


                // the absolute width if requested
                liWidth = (long)Math.Round(((double)liWidth / 100) * _WidthPercent);
                liHeight = (long)Math.Round(((double)liHeight / 100) * _WidthPercent);
            }

            UInt32Value uiID = 0; 

            // Add image to the package 
            String psId = DOCXGenerator.AddImagePart(this.Filename);

            DW.Extent oExtent = new DW.Extent()
            {
                Cx = liWidth,
                Cy = liHeight

            };

            DW.Inline oInline = new DW.Inline(
                    oExtent,
                    new DW.EffectExtent()
                    {
                        LeftEdge = 0L,
                        TopEdge = 0L,
                        RightEdge = 0L,
                        BottomEdge = 0L
                    },

                    new DW.DocProperties()
                    {
                        Id = 1U,
                        Name = System.IO.Path.GetFileName(_Filename),
                        Description = _AlternateText
                    },

                    new DW.NonVisualGraphicFrameDrawingProperties(
                        new A.GraphicFrameLocks()
                        {
                            NoChangeAspect = true
                        }),

                    new A.Graphic(
                        new A.GraphicData(

                            new PIC.Picture(

                                new PIC.NonVisualPictureProperties(
                                    new PIC.NonVisualDrawingProperties()
                                    {
                                        Id = uiID,
                                        Name = System.IO.Path.GetFileName(_Filename),
                                        Description = _AlternateText
                                    },
                                    new PIC.NonVisualPictureDrawingProperties()),

                                // Image fill
                                new PIC.BlipFill(
                                    new A.Blip(
                                        new A.BlipExtensionList(
                                            new A.BlipExtension()
                                            {
                                                Uri = "{28A0092B-C50C-407E-A947-70E740481C1C}"
                                            })
                                    )
                                    {
                                        // Embed must be the relationship id that AddImagePart
                                        // returned, or the picture shows as missing.
                                        Embed = psId,
                                        CompressionState = A.BlipCompressionValues.Print
                                    },
                                    new A.Stretch(
                                        new A.FillRectangle())),

                                new PIC.ShapeProperties(
                                    new A.Transform2D(
                                        new A.Offset()
                                        {
                                            X = 0,
                                            Y = 0
                                        },
                                        new A.Extents()
                                        {
                                            Cx = liWidth,
                                            Cy = liHeight
                                        }),
                                    new A.PresetGeometry(
                                        new A.AdjustValueList()
                                    )
                                    { 
                                        Preset = A.ShapeTypeValues.Rectangle
                                    }))
                        )  
                        {
                            // This URI marks the graphic data as a picture so that word processors
                            // load the PIC content.
                            Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture"
                        })
                    )
            {
                DistanceFromTop = 0,
                DistanceFromBottom = 0,
                DistanceFromLeft = 0,
                DistanceFromRight = 0
            };

            Drawing poOpenXmlDrawing = new Drawing(oInline);

            // The drawing is inline inside a run, with no spacing around it, so it flows like a
            // character in the text.
            poResult.Add(new Run(poOpenXmlDrawing));


            return poResult;
        }
        #endregion


    }

}
