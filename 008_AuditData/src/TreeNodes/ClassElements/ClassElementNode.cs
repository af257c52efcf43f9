/*
 * Tree nodes for class elements, which are the functions and variables of string, numeric,
 * date/time and boolean kind, kept in a serializable document tree. BaseClassElementNode holds
 * per-node output settings and can tell whether the node lies under a ClassNode that has a matrix
 * input class. BaseClassFunctionNode turns its item's display or reference string into paragraph
 * elements, line by line and coloured, and decides which child node types it accepts. Each
 * concrete class binds itself to one item type through SetItemReferenceHandler, GetItemType and a
 * typed Item property, and has its own static logger.
 */
using System;
using System.Linq;
using System.Xml.Serialization;
using lanneTec.Document.Blocks;
using lanneTec.Document;
using lanneTec.Elements;
using AuditData.DatastoreItems.ClassElements;
using NLog;
using AuditData.Handler;
using AuditData.CustomAttributes;
using System.Collections.Generic;
using ValbeTo;
using lanneTec.Document.Renderers;
using System.Drawing;

namespace AuditData.TreeNodes.ClassElements
{
	/// <summary>
	/// XmlInclude registers the two derived node families so that XmlSerializer can write and read
	/// them wherever a member is typed as this base class.
	/// </summary>
	[XmlInclude(typeof(BaseClassVariableNode))]
	[XmlInclude(typeof(BaseClassFunctionNode))]
	[Serializable()]
    public abstract class BaseClassElementNode : TreeNodes.Contents.BaseContentNode
	{
		/// <summary>
		/// Defaults to an empty string rather than null. BuildDOM in the function nodes copies it
		/// onto plain text parts but not onto link elements.
		/// </summary>
		private string _CharacterStyleName = "";
		/// <summary>
		/// Copied onto every text part or link that BuildDOM emits for this node, which is one per
		/// non-empty line.
		/// </summary>
		private lanneTec.Elements.TextPart.LeadingSpaceTypes _LeadingSpaceInOutput;
		private string _ValueFormat;
		private string _ParameterName;
        /// <summary>
        /// Empty by default, like the character style, and read and written only through
        /// MatrixBeginSubgroup here.
        /// </summary>
        private string _MatrixBeginSubgroup = "";
		private MatrixHighlightTypes _MatrixTitleHighlight;

		protected BaseClassElementNode()
		{
		}

        [MultiEditEnabled()]
		public lanneTec.Elements.TextPart.LeadingSpaceTypes LeadingSpaceInOutput
		{
			get
			{
				return _LeadingSpaceInOutput;
			}
			set
			{
				_LeadingSpaceInOutput = value;
			}
		}

		public string CharacterStyleName
		{
			get
			{
				return _CharacterStyleName;
			}
			set
			{
				_CharacterStyleName = value;
			}
		}

        [MultiEditEnabled()]
		public string ValueFormat
		{
			get
			{
				return _ValueFormat;
			}
			set
			{
				_ValueFormat = value;
			}
		}

		public string ParameterName
		{
			get
			{
				return _ParameterName;
			}
			set
			{
				_ParameterName = value;
			}
		}

        public string MatrixBeginSubgroup
        {
            get
            {
                return _MatrixBeginSubgroup;
            }
            set
            {
                _MatrixBeginSubgroup = value;
            }
        }

		public MatrixHighlightTypes MatrixTitleHighlight
		{
			get
			{
				return _MatrixTitleHighlight;
			}
			set
			{
				_MatrixTitleHighlight = value;
			}
		}

        /// <summary>
        /// Walks up to the nearest ClassNode ancestor through GetParentByType. Returns true only
        /// when such an ancestor exists and its GetMatrixInputClass result is not null, and false
        /// in both other cases, so a node outside any ClassNode is never in a matrix.
        /// </summary>
        public bool IsInMatrix()
        {
            Branches.ClassNode parentClassNode = GetParentByType<Branches.ClassNode>();
            if (parentClassNode != null)
            {
                if (parentClassNode.GetMatrixInputClass() != null)
                {
                    return true;
                }
                return false;
            }
            return false;
        }
	}
	[XmlInclude(typeof(StringFunctionNode))]
	[XmlInclude(typeof(NumericFunctionNode))]
	[XmlInclude(typeof(DateTimeFunctionNode))]
	[XmlInclude(typeof(BooleanFunctionNode))]
	[Serializable()]
	public abstract class BaseClassFunctionNode : BaseClassElementNode
	{
		/// <summary>
		/// Static, so all instances of this class share one logger, which the moLogger override at
		/// the end of the class hands out.
		/// </summary>
		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		protected BaseClassFunctionNode() : base()
		{
		}


		/// <summary>
		/// Writes only into a ParagraphBlock; any other block, including a null block, is skipped
		/// without error. The text comes from the item's reference string when
		/// pbBuildClassElementsAsTextReferences is set and from its display string otherwise. Each
		/// line becomes one element, with a LineFeed between lines.
		/// </summary>
		public override void BuildDOM(DOM poDOM, Block poBlock, bool pbBuildClassElementsAsTextReferences, List<BaseNode> poMarkupNodes)
		{
            if (poBlock is ParagraphBlock)
            {
				string[] lines;
				// Line endings are unified before splitting: CRLF goes to CR first, then lone LF
				// to CR, so a CRLF pair yields one break rather than two. Example: "a\r\nb\n"
				// becomes "a\rb\r" and splits into "a", "b" and "", giving text a, line feed, text
				// b, line feed, and nothing for the trailing empty entry.
				if (pbBuildClassElementsAsTextReferences)
				{
					lines = ((BaseClassFunctionItem)Item).ValueReferenceString(this).Replace("\r\n", "\r").Replace("\n", "\r").Split(Convert.ToChar("\r"));
				}
				else
				{
					lines = ((BaseClassFunctionItem)Item).ValueDisplayString(this).Replace("\r\n", "\r").Replace("\n", "\r").Split(Convert.ToChar("\r"));
				}

				// Index of the current line, compared with the last index so that no LineFeed
				// follows the final line.
				int i = 0;
				foreach (string lsLine in lines)
				{
					// The function colour applies only while colourizing is on, and black applies
					// otherwise. A node listed in poMarkupNodes gets the markup colour instead,
					// whichever of the two was chosen.
					Color lcFontColor = DocumentBuilder.ColorizeVariablesAndFunctions ? GlobalSettings.DocumentBuilder.ColorFunctions : Color.Black;
					if (poMarkupNodes != null && poMarkupNodes.Contains(this))
					{
						lcFontColor = GlobalSettings.DocumentBuilder.ColorMarkup;
					}

					// An empty line adds no text but still reaches the line-feed step, so blank
					// lines in the source survive as consecutive line feeds.
					if (String.IsNullOrEmpty(lsLine) == false)
					{
						// A clickable reference is built only when colourizing is on and the
						// target renderer is a GnosticeDOCXRenderer, and its URI carries the
						// item's DeclarationNodeKey. The link gets the leading space setting but
						// no character style, unlike the plain text branch.
						if (DocumentBuilder.ColorizeVariablesAndFunctions && poDOM.TargetRenerer is GnosticeDOCXRenderer)
						{
							URIReference functionNode = new URIReference(lsLine, new Uri("http://ClassNodeLink." + Item.DeclarationNodeKey.ToString()), lcFontColor)
							{
								LeadingSpace = LeadingSpaceInOutput
							};

							((ParagraphBlock)poBlock).AddElement(functionNode);
						}
						else
						{
							((ParagraphBlock) poBlock).AddElement(new TextPart(lsLine, lcFontColor, false)
                            {
                                LeadingSpace = LeadingSpaceInOutput,
                                CharacterStyleName = CharacterStyleName
                            });
                        }
					}

					//fuegt nach jeder Zeile einen Zeilenumbruch ein - sofern es nicht die letzte Zeile ist
                    if (i < (lines.Count() - 1))
                    {
                        ((ParagraphBlock)poBlock).AddElement(new LineFeed());
                    }
                    i++;
                }

            }
		}

        /// <summary>
        /// When GetRealTreeParentNode returns this node itself, the node decides alone and accepts
        /// only AnnotationNode. Otherwise the question goes to that parent, so the enclosing node's
        /// rules apply. The returned node must not be null, because Equals is called on it.
        /// </summary>
        public override bool AppendAllowed(Type poNodeType)
        {
            BaseNode treeParent = GetRealTreeParentNode();
            if (treeParent.Equals(this))
            {
                //falls notwendig...erweiterbar...
                //fügt dem Contents AnnotationItems mit spezifischer NodeKey Zuordnung hinzu;
                //speziell zum Anwendungsgebiet der Fußnoten gedacht
                if (poNodeType == typeof(Contents.AnnotationNode))
                {
                    return true;
                }
                return false;
            }
            else
            {
                //an BaseBranchNode weiterleiten
                return treeParent.AppendAllowed(poNodeType);
            }
        }

		/// <summary>
		/// Returns this class's own static logger; each subclass below overrides it again with its
		/// own.
		/// </summary>
		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }
		
	}

	/// <summary>
	/// Binds a function node to StringFunctionItem. Rendering and append rules come unchanged from
	/// BaseClassFunctionNode.
	/// </summary>
	[Serializable()]
	public class StringFunctionNode : BaseClassFunctionNode
	{
		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal StringFunctionNode() : base()
		{
		}

		/// <summary>
		/// Passes the same item type that GetItemType reports, so the datastore binding and the
		/// declared type agree.
		/// </summary>
		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<StringFunctionItem>(poItemKey, poDS, bAddNodeReference);
		}


		public override Type GetItemType()
		{
			return typeof(StringFunctionItem);	
		}

		/// <summary>
		/// Hides the base Item with a typed view. The explicit cast throws InvalidCastException if
		/// the stored item is of another type and passes null through.
		/// </summary>
		public new  StringFunctionItem  Item
		{
			get
			{
				return (StringFunctionItem) base.Item;
			}
		}

		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }

	}

	/// <summary>
	/// Same pattern as StringFunctionNode, bound to NumericFunctionItem in all three type-specific
	/// members.
	/// </summary>
	[Serializable()]
	public class NumericFunctionNode : BaseClassFunctionNode
	{

		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal NumericFunctionNode() : base()
		{
		}

		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<NumericFunctionItem>(poItemKey, poDS, bAddNodeReference);
		}


		public override Type GetItemType()
		{
			return typeof(NumericFunctionItem);	
		}

		public new  NumericFunctionItem  Item
		{
			get
			{
				return (NumericFunctionItem) base.Item;
			}
		}

		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }
	}

	/// <summary>
	/// Same pattern, bound to DateTimeFunctionItem.
	/// </summary>
	[Serializable()]
	public class DateTimeFunctionNode : BaseClassFunctionNode
	{

		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal DateTimeFunctionNode() : base()
		{
		}

		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<DateTimeFunctionItem>(poItemKey, poDS, bAddNodeReference);
		}


		public override Type GetItemType()
		{
			return typeof(DateTimeFunctionItem);	
		}

		public new  DateTimeFunctionItem  Item
		{
			get
			{
				return (DateTimeFunctionItem) base.Item;
			}
		}

		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }
	}

	/// <summary>
	/// Same pattern, bound to BooleanFunctionItem.
	/// </summary>
	[Serializable()]
	public class BooleanFunctionNode : BaseClassFunctionNode
	{
		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal BooleanFunctionNode() : base()
		{
		}

		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<BooleanFunctionItem>(poItemKey, poDS, bAddNodeReference);
		}

		public override Type GetItemType()
		{
			return typeof(BooleanFunctionItem);		
		}

		public new  BooleanFunctionItem  Item
		{
			get
			{
				return (BooleanFunctionItem) base.Item;
			}
		}

		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }
	}

	/// <summary>
	/// First of the variable nodes, which derive from BaseClassVariableNode rather than
	/// BaseClassFunctionNode. This one binds to StringVariableItem through the same three members
	/// as the function nodes.
	/// </summary>
	[Serializable()]
	public class StringVariableNode : BaseClassVariableNode
	{
		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal StringVariableNode() : base()
		{
		}

		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<StringVariableItem>(poItemKey, poDS, bAddNodeReference);
		}

		public override Type GetItemType()
		{
			return typeof(StringVariableItem);
		}

		public new  StringVariableItem  Item
		{
			get
			{
				return (StringVariableItem) base.Item;
			}
		}

		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }
	}

	/// <summary>
	/// Variable node bound to NumericVariableItem.
	/// </summary>
	[Serializable()]
	public class NumericVariableNode : BaseClassVariableNode
	{
		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal NumericVariableNode() : base()
		{
		}

		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<NumericVariableItem>(poItemKey, poDS, bAddNodeReference);
		}

		public override Type GetItemType()
		{
			return typeof(NumericVariableItem);	
		}

		public new  NumericVariableItem  Item
		{
			get
			{
				return (NumericVariableItem) base.Item;
			}
		}

		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }

	}

	/// <summary>
	/// Variable node bound to DateTimeVariableItem.
	/// </summary>
	[Serializable()]
	public class DateTimeVariableNode : BaseClassVariableNode
	{

		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		internal DateTimeVariableNode() : base()
		{
		}

		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<DateTimeVariableItem>(poItemKey, poDS, bAddNodeReference);
		}

		public override Type GetItemType()
		{
			return typeof(DateTimeVariableItem);
		}

		public new  DateTimeVariableItem  Item
		{
			get
			{
				return (DateTimeVariableItem) base.Item;
			}
		}		

		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }

	}

	/// <summary>
	/// Variable node bound to BooleanVariableItem, with its own static logger like every class
	/// here.
	/// </summary>
	[Serializable()]
	public class BooleanVariableNode : BaseClassVariableNode
	{

		[NonSerialized()]
		static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        internal BooleanVariableNode()
            : base()
		{
		}

		internal override void SetItemReferenceHandler(Guid poItemKey, Datastore poDS, bool bAddNodeReference = true)
		{
			SetItemReferenceHandler<BooleanVariableItem>(poItemKey, poDS, bAddNodeReference);
		}

		public override Type GetItemType()
		{
			return typeof(BooleanVariableItem);	
		}

		/// <summary>
		/// Typed view on the base item, with the same cast rules as the other nodes.
		/// </summary>
		public new  BooleanVariableItem  Item
		{
			get
			{
				return (BooleanVariableItem) base.Item;
			}
		}

		protected override NLog.Logger moLogger 
		{ get { return _moLogger; } }

	}
}
