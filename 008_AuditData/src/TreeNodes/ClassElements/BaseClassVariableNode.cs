/*
 * Shared base for variable nodes; it writes the variable's value into a paragraph block. The value
 * is split into lines, and each line becomes either a text part or, in colourized DOCX output, a
 * link to the screen or class declaration where the value is entered. Line feeds are placed
 * between the lines, and a null value may be left out entirely, depending on ShowNullValueTextDOM.
 */
using AuditData.CustomAttributes;
using NLog;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;

namespace AuditData.TreeNodes.ClassElements
{
#pragma warning disable CS1591
    /// <summary>
    /// The XmlInclude attributes let XML serialization read and write the four concrete variable
    /// node types through this abstract base.
    /// </summary>
    [Serializable()]
    [XmlInclude(typeof(StringVariableNode))]
    [XmlInclude(typeof(NumericVariableNode))]
    [XmlInclude(typeof(DateTimeVariableNode))]
    [XmlInclude(typeof(BooleanVariableNode))]
    public abstract class BaseClassVariableNode : BaseClassElementNode
    {
        // Logger für den aktuellen Datentyp
        [NonSerialized()]
        static private Logger _moLogger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Per-node setting read in BuildDOM to decide whether a null value is still written.
        /// </summary>
        private bool _ShowNullValueTextDOM;

        // Konstruktoren
        // -------------
        protected BaseClassVariableNode()
            : base()
        { }

        // Eigenschaften
        // -------------

        /// <summary>
        /// True : zeigt an das die Wertetexte nur angezeigt werden sollen wenn ein Wert angegeben wurde
        /// </summary>
        [MultiEditEnabled()]
        public bool ShowNullValueTextDOM
        {
            get
            { return _ShowNullValueTextDOM; }
            set
            { _ShowNullValueTextDOM = value; }
        }

        protected override Logger moLogger
        {
            get { return _moLogger; }
        }

        /// <summary>
        /// Hides the base Item with the variable item type, so callers get the assignment and
        /// screen lookups without a cast.
        /// </summary>
        public new DatastoreItems.ClassElements.BaseClassVariableItem Item
        {
            get { return (DatastoreItems.ClassElements.BaseClassVariableItem)base.Item; }
        }

        // Methoden
        // --------
        public override void BuildDOM(lanneTec.Document.DOM poDOM, lanneTec.Document.Blocks.Block poBlock, bool pbBuildClassElementsAsTextReferences, System.Collections.Generic.List<BaseNode> poMarkupNodes)
        {
            // Only paragraph blocks receive output; any other block type leaves the document
            // unchanged.
            if (poBlock is lanneTec.Document.Blocks.ParagraphBlock)
            {
                DatastoreItems.ClassElements.BaseClassVariableItem loItem = this.Item;

                bool lbSkipValue = false;
                // A value is skipped only when an assignment exists, it is null and the flag is
                // false; a missing assignment is still written.
                if (loItem.Assignment != null && loItem.Assignment.IsNull && ShowNullValueTextDOM == false)
                { lbSkipValue = true; }

                if (lbSkipValue == false)
                {
                    string[] larrValues;
                    if (pbBuildClassElementsAsTextReferences)
                    {
                        // Windows and Unix line ends are normalised to "\r" before splitting, so
                        // "a\r\nb\nc" gives "a", "b" and "c".
                        larrValues = loItem.ValueReferenceString(this).Replace("\r\n", "\r").Replace("\n", "\r").Split(System.Convert.ToChar("\r"));
                    }
                    else
                    {
                        larrValues = loItem.ValueDisplayString(this).Replace("\r\n", "\r").Replace("\n", "\r").Split(System.Convert.ToChar("\r"));
                    }

                    int n = 0;
                    foreach (string lsValue in larrValues)
                    {
                        // Standardfarbe falls keine Abweichung existiert
                        System.Drawing.Color loColor = DocumentBuilder.ColorizeVariablesAndFunctions ? ValbeTo.GlobalSettings.DocumentBuilder.ColorVariables : System.Drawing.Color.Black;

                        // Farbe überlagert falls MarkupNodes angemeldet:
                        if (poMarkupNodes != null && poMarkupNodes.Contains(this))
                        {
                            // Nodes listed as markup nodes take the markup colour in place of the
                            // default colour.
                            loColor = ValbeTo.GlobalSettings.DocumentBuilder.ColorMarkup;
                        }

                        // Empty lines add no text, yet the line feed below still keeps the line
                        // count intact.
                        if (string.IsNullOrEmpty(lsValue) == false)
                        {
                            // Links are created only when colourizing is on and the target
                            // renderer is the Gnostice DOCX renderer; all other output gets plain
                            // text parts.
                            if (DocumentBuilder.ColorizeVariablesAndFunctions && poDOM.TargetRenerer is lanneTec.Document.Renderers.GnosticeDOCXRenderer)
                            {
                                // Add Link to Datafield for Navigation
                                TreeNodes.Branches.ScreenNode loLinkedScreenNode = null;
                                // A variable whose input is not activated links to the first of
                                // its screens; otherwise it links to the active input screen.
                                if (loItem.IsInputActivated == false)
                                {
                                    // Check Bounds for Input-Screens
                                    List<TreeNodes.Branches.ScreenNode> loScreenNodes = loItem.xGetScreenNodes();
                                    if(loScreenNodes.Count > 0)
                                    { loLinkedScreenNode = loScreenNodes.First(); }                                    
                                    
                                }
                                else
                                {
                                    // Check Bounds for Input-Screen
                                    loLinkedScreenNode = loItem.xGetActiveInputScreen();
                                }
                                
                                if(loLinkedScreenNode != null)
                                {
                                    // The link target carries the screen node key so clicking the
                                    // value can go to that dialog.
                                    lanneTec.Elements.URIReference loReference = new lanneTec.Elements.URIReference(lsValue, new Uri("http://DialogNodeLink." + loLinkedScreenNode.Key.ToString()), loColor);
                                    loReference.LeadingSpace = this.LeadingSpaceInOutput;

                                    ((lanneTec.Document.Blocks.ParagraphBlock)poBlock).AddElement(loReference);
                                }
                                else
                                {
                                    // Add Link to Datafield for Navigation
                                    lanneTec.Elements.URIReference loReference = new lanneTec.Elements.URIReference(lsValue, new Uri("http://ClassNodeLink." + this.Item.DeclarationNodeKey.ToString()), ValbeTo.GlobalSettings.DocumentBuilder.ColorMatrixVariables);
                                    // Without a screen the link points to the declaration node and
                                    // always uses the matrix variable colour, so the markup colour
                                    // does not apply here.
                                    loReference.LeadingSpace = this.LeadingSpaceInOutput;

                                    ((lanneTec.Document.Blocks.ParagraphBlock)poBlock).AddElement(loReference);
                                }

                            }
                            else
                            {
                                ((lanneTec.Document.Blocks.ParagraphBlock)poBlock).AddElement(new lanneTec.Elements.TextPart(lsValue, loColor) { LeadingSpace = this.LeadingSpaceInOutput, CharacterStyleName = this.CharacterStyleName });
                            }
                        }

                        // A line feed goes between lines but not after the last one, so three
                        // lines get two line feeds.
                        if (n < larrValues.Count() - 1)
                        {
                            ((lanneTec.Document.Blocks.ParagraphBlock)poBlock).AddElement(new lanneTec.Elements.LineFeed());
                        }
                        n++;
                    }

                }
            }
        }

        /// <summary>
        /// When the node is its own real parent, only annotations may be appended; otherwise the
        /// real parent decides.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            // Parent ist aktueller Knoten
            BaseNode loBaseNode = this.GetRealTreeParentNode();
            if (loBaseNode.Equals(this) == true)
            {
                if (poNodeType == typeof(AuditData.TreeNodes.Contents.AnnotationNode)) { return true; }
                return false;
            }

            // Operation an Parentknoten delegieren
            return loBaseNode.AppendAllowed(poNodeType);
        }

#pragma warning restore CS1591

    }
}
