/*
 * Abstract base for every datastore item: the object that holds the shared data (key, name, text,
 * note, external references, adaption flags, permissions) behind one or more tree nodes. Each item
 * keeps a map of the nodes that reference it in NodesRefHandler, and each node set up by
 * InitNewItemNode points back to the item through an ItemRefHandler, so the counts, scope checks
 * and usage checks below all walk that map. A node in a parameter tree leads on to the item
 * holding that tree, so scope and usage checks can follow references through it. The
 * individualization accessors dispatch on runtime type, and TransformOldComment turns a comment
 * stored through the Comment setter into a note or an individualization.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml.Serialization;
using ValbeTo.Helper;
using AuditData.CustomAttributes;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Contents;
using AuditData.Handler;
using AuditData.Permissions;
using AuditData.Serializer;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using ExpressionEvaluator;
using ExpressionEvaluator.Deklarations.Classes;
using NLog;

namespace AuditData.DatastoreItems
{
    
	/// <summary>
	/// Basisklasse aller Objekte.
	/// </summary>
	[Serializable]
	[XmlInclude(typeof(ChapterItem))]
	[XmlInclude(typeof(PropertyOverloadTextItem))]
	[XmlInclude(typeof(ScreenItem))]
	[XmlInclude(typeof(ElseItem))]
	[XmlInclude(typeof(StructurePositionMarkerItem))]
	[XmlInclude(typeof(AdaptionParagraphItem))]
	[XmlInclude(typeof(IfItem))]
	[XmlInclude(typeof(ParagraphItem))]
	[XmlInclude(typeof(BaseRootItem))]
	[XmlInclude(typeof(ClassItem))]
	[XmlInclude(typeof(TableItem))]
	[XmlInclude(typeof(TableRowItem))]
	[XmlInclude(typeof(TableCellItem))]
	[XmlInclude(typeof(TableColumnItem))]
	[XmlInclude(typeof(ListItem))]
	[XmlInclude(typeof(ChartItem))]
	[XmlInclude(typeof(ChartSeriesItem))]
	[XmlInclude(typeof(ChartDatapointItem))]
	[XmlInclude(typeof(BaseClassElementItem))]
	[XmlInclude(typeof(TextItem))]
	[XmlInclude(typeof(FootnoteItem))]
	[XmlInclude(typeof(LinebreakItem))]
	[XmlInclude(typeof(PagebreakItem))]
	[XmlInclude(typeof(SectionItem))]
	[XmlInclude(typeof(SegmentItem))]
	[XmlInclude(typeof(TabulatorItem))]
	[XmlInclude(typeof(TocItem))]
	[XmlInclude(typeof(TofItem))]
	[XmlInclude(typeof(ImageItem))]
	[XmlInclude(typeof(BlockLabelItem))]
	[XmlInclude(typeof(OverloadStyleItem))]
	[XmlInclude(typeof(DocumentStyleOverloadItem))]
	[XmlInclude(typeof(IndividualizationRefItem))]
	public abstract class BaseItem
	{
        /// <summary>
        /// Excluded from binary serialization; the matching Datastore property is also XmlIgnore,
        /// so the owning datastore has to be assigned again after an item is loaded.
        /// </summary>
        [NonSerialized]
        protected Datastore _Datastore;

        /// <summary>
        /// Only reachable through the Permissions property; nothing here creates the list, so it
        /// stays null until a caller assigns one.
        /// </summary>
        private List<BasePermission> _Permissions;
		private NodeNote _Note;
		/// <summary>
		/// Each change date starts as DateTime.MinValue, which is what the getters return for a
		/// note, reference set or flag set that was never stamped.
		/// </summary>
		private DateTime _NoteChangeDate = new DateTime();
		private NodeExternalReferences _ExternalReferences;
		private DateTime _ExternalReferencesChangeDate = new DateTime();
		private AdaptionItemFlags _AdaptionFlags;
		private DateTime _AdaptionFlagsChangeDate = new DateTime();
		
		/// <summary>
		/// Key of the item itself; InitNewItemNode copies it into each new node's back-reference,
		/// so it should be set before nodes are created.
		/// </summary>
		private Guid _Key = Guid.Empty;
		private string _Name = String.Empty;
		private string _Text = String.Empty;
		private string _Description = String.Empty;
		
		/// <summary>
		/// Created inline, so every instance constructed through the normal constructor starts with
		/// an empty reference map; it is not serialized and has to be rebuilt by adding references
		/// again.
		/// </summary>
		[NonSerialized]
		private NodesRefHandler _NodesRefHandler = new NodesRefHandler();

		
		/// <summary>
		/// User logins paired with the change dates above; they are plain fields and are not filled
		/// automatically when Note, ExternalReferences or AdaptionFlags change.
		/// </summary>
		private string _NoteUsername = String.Empty;
		private string _ExternalReferencesUsername = String.Empty;
		private string _AdaptionFlagsUsername = String.Empty;

		/// <summary>
		/// Kept in step with _DeclarationNode by the DeclarationNode setter, so the key can be
		/// serialized while the node object itself is not.
		/// </summary>
		private Guid _DeclarationNodeKey = Guid.Empty;
		
		/// <remarks>Wird nachgeladen nach dem Import und muss daher connected sein
		/// damit nicht permanent beim Traversieren der Struktur der Referenzknoten im Constructor
		/// angelegt wird. Muss auch beim Löschen gefüllt sein!
		/// </remarks>
		private BaseNode _DeclarationNode;
		

		
		/// <summary>
		/// Erzeugt ein neues Item.
		/// Wird auch bei serializable Classes aufgerufen. Kontrollieren ob es den NodeRefHandler dann gibt.
		/// </summary>
        protected BaseItem() 
        {
        }


		/// <summary>
		/// Erzeugt einen Knoten als Referenz basierend auf dessen cloned neuem Item
		/// </summary>
		public BaseNode CreateNewReferenceNodeWith(BaseNode poDefault, Guid poGuid = new Guid())
		{
			// The node built here only supplies the concrete node type this item produces; the
			// node actually returned is a copy of poDefault.
			BaseNode loNode = CreateNewReferenceNode();
			Type loNodeType = loNode.GetType();

			// Removes whatever reference is stored under the probe node's key, so the probe does
			// not stay in this item's reference map and skew NodesRefCount or the scope checks.
			RemoveNodeReference(loNode.Key);

			// Exact type match is required; a poDefault of a derived or base node type falls
			// through to the exception below.
			if(loNodeType.Equals(poDefault.GetType()))
			{
				// Round-trips poDefault through ValbeTo.XMLFunctions to a string and back, giving
				// a separate node instance whose settings match the default.
				BaseNode loNewItem = (BaseNode)ValbeTo.XMLFunctions.StringToObject(ValbeTo.XMLFunctions.ObjectToString(poDefault), poDefault.GetType());

				// A branch node copied this way would bring along its serialized children;
				// clearing them makes the new reference node start empty.
				if (loNewItem is BaseBranchNode)
				{
					((BaseBranchNode)loNewItem).Nodes.Clear();
				}	

				// Gives the copy its key (poGuid or a fresh one), the back-reference to this item
				// and an entry in NodesRefHandler.
				InitNewItemNode(loNewItem, poGuid);
				
				return loNewItem;
			}
			throw new Exception("Falscher Default Type!");
		}

		/// <summary>
		/// Erzeugt einen Node der als Deklaration im BaseTreeRootNode verwendet wird
		/// </summary>
		public BaseNode CreateNewDeclarationNodeWith(BaseNode poDefault, Guid poGuid = new Guid())
		{

			// The setter also copies the node's key into DeclarationNodeKey.
			DeclarationNode = CreateNewReferenceNodeWith(poDefault, poGuid);
			return DeclarationNode;
		}

		/// <summary>
		/// Erzeugt einen Node der als Deklaration im BaseTreeRootNode verwendet wird
		/// </summary>
		public BaseNode CreateNewDeclarationNode()
		{
			// Unlike CreateNewDeclarationNodeWith, this keeps the node from CreateNewReferenceNode
			// as it is, with no default copied in.
			DeclarationNode = CreateNewReferenceNode();
			return DeclarationNode;
		}

		/// <summary>
		/// setzt notwendige minimalinformationen für ein Node
		/// </summary>
		protected BaseNode InitNewItemNode(BaseNode poNewNode, Guid poGuid = new Guid())
		{
			// A default-valued Guid is treated as no key supplied; for example
			// CreateNewReferenceNodeWith(default) without a second argument ends up with a key
			// from Guid.NewGuid.
			if(poGuid == new Guid())
			{
				poNewNode.Key = Guid.NewGuid();
			}else
			{
				poNewNode.Key = poGuid;
			}

			// The back-reference pairs this item's Key with the item itself, so a node can reach
			// its item and the key it was created for.
			poNewNode.ItemRefHandler = new ItemRefHandler();
			poNewNode.ItemRefHandler.Reference = new KeyValuePair<Guid, BaseItem>(Key, this);

			// No duplicate check is made here, unlike AddNodeReference; each call adds one entry
			// keyed by the node's key.
			NodesRefHandler.References.Add(poNewNode.Key, poNewNode);	

			return poNewNode;
		}
		#region properties
		
        


		
		[Category("Allgemein"),
		Browsable(true),
		ReadOnly(false),
		Description("Key für dieses Element"),
		DisplayName("Key")
		]
		public Guid Key
		{
			// Plain storage; changing Key later does not update the back-references already stored
			// in existing nodes.
			get { return _Key;}
			set	{ _Key = value; }
		}

		/// <summary>
		/// Name des Items
		/// </summary>
		[Category("Allgemein"),
		Browsable(true),
		ReadOnly(false),
		Description("Name des Items"),
		DisplayName("Name")
		]
		public string Name
		{
			get { return _Name;}
			set	{ _Name = value; }
		}


		/// <summary>
		/// Die spezialisierung des Name
		/// </summary>
		[Category("Allgemein"),
		Browsable(true),
		ReadOnly(false),
		Description("Text des Items"),
		DisplayName("Text"),
        MultiEditEnabled()
		]
		public string Text
		{
			get { return _Text;}
			set	{ _Text = value; }
		}


		/// <summary>
		/// Beschreibung des Items
		/// </summary>
		[Category("Allgemein"),
		Browsable(true),
		ReadOnly(false),
		Description("Beschreibung des Items"),
		DisplayName("Beschreibung"),
        MultiEditEnabled()
		]
		public string Description
		{
			get { return _Description;}
			set	{ _Description = value; }
		}
		#endregion properties

		#region NodesRefHandler

		/// <summary>
		/// Number of nodes currently registered as referencing this item, counted over all trees.
		/// </summary>
		public int NodesRefCount
		{
			get
			{
				return NodesRefHandler.References.Count;
			}
		}
	
		/// <summary>
		/// XmlIgnore keeps the reference map out of XML; virtual so a derived item can supply its
		/// own handler.
		/// </summary>
		[XmlIgnore]
		public virtual NodesRefHandler NodesRefHandler
		{
			get { return _NodesRefHandler; }
			set { _NodesRefHandler = value; }
		}
		#endregion

		#region Comment

        /// <summary>
        /// Hold a comment and its metadata handed in through the Comment, CommentModifyDateTime and
        /// CommentModifyWinLogin setters until TransformOldComment converts them.
        /// </summary>
        private NodeComment moOldCommentToTransform;
        private DateTime mdOldCommentModifyDateTime = new DateTime();
        private string msOldCommentModifyWinLogin;

        /// <summary>
        /// Each concrete item supplies its own logger; TransformOldComment writes through it.
        /// </summary>
        protected abstract Logger moLogger { get; }

        /// <summary>
        /// Used by GetDisplayableName when Text is empty or whitespace.
        /// </summary>
        public abstract string DisplayNameOrType(bool pbDisplayItemType = false);
        /// <summary>
        /// Builds a node of the concrete type that belongs to this item; CreateNewReferenceNodeWith
        /// and CreateNewDeclarationNode build on it.
        /// </summary>
        public abstract BaseNode CreateNewReferenceNode();
        public abstract Type GetNodeType();

		/// <summary>
		/// Default hooks for the expression evaluator do nothing; RegisterToExpressionEvaluator
		/// hands back the class it was given unchanged.
		/// </summary>
		public virtual void SetValueToExpressionEvaluator(){}
		public virtual SharedClass RegisterToExpressionEvaluator(Evaluator poEvaluator, SharedClass poEvaluatorClass)
		{
			return poEvaluatorClass;
		}

		public virtual void SetupAfterCompileSuccess()
		{
                    
		}

		/// <summary>
		/// Konvertiert einen alten Kommentar in die neuen Möglichkeiten: Kommentar und Individualisierung
		/// </summary>
		public void TransformOldComment()
		{
            // Nothing happens when no comment is waiting, so repeated calls after a successful
            // conversion are no-ops because the field is cleared.
            if (moOldCommentToTransform != null)
            {
                // For class variables the comment becomes a note on each dialog screen that uses
                // the variable; references in other trees are skipped.
                if (this is BaseClassVariableItem)
                {
                    foreach (BaseNode loNode in NodesRefHandler.References.Values)
                    {
                        if (loNode.RootNode is DialogTreeRootNode)
                        {
                            // The note lands on the enclosing screen's item, not on the variable;
                            // a dialog reference with no ScreenNode above it stops the conversion
                            // with an exception.
                            ScreenNode loScreeNode = loNode.GetParentByType<ScreenNode>();
                            if (loScreeNode != null)
                            {
                                loScreeNode.Item.Note = new NodeNote { Text = moOldCommentToTransform.Text};
                                loScreeNode.Item.NoteModifyDateTime = mdOldCommentModifyDateTime;
                                loScreeNode.Item.NoteModifyWinLogin = msOldCommentModifyWinLogin;
                            }
                            else
                            {
                                throw new Exception("Nicht abgehandelte Transformation!");
                            }
                            
                        }
                    }
                    // Cleared only after the loop, so an exception part-way leaves the comment in
                    // place and some screens already updated.
                    moOldCommentToTransform = null;
                }
                else
                {
                    // Konvertierung: Alte Kommentare in Individualisierung umwandeln, danach Kommentar entfernen
                    BlockIndividualization lrBlockIndividualization = new BlockIndividualization();
                    // Maps each of the three comment positions to the matching individualization
                    // position; any other value leaves the individualization's default position.
                    switch (moOldCommentToTransform.TextPosition)
                    {
                        case NodeComment.TextPositions.After:
                            {
                                lrBlockIndividualization.TextPosition = BlockIndividualization.IndividualTextPositions.After;
                                break;
                            }
                        case NodeComment.TextPositions.Before:
                            {
                                lrBlockIndividualization.TextPosition = BlockIndividualization.IndividualTextPositions.Before;
                                break;
                            }
                        case NodeComment.TextPositions.Replace:
                            {
                                lrBlockIndividualization.TextPosition = BlockIndividualization.IndividualTextPositions.Replace;
                                break;
                            }
                    }
                    // Splits on line feed and trims each line, dropping blank ones; for example
                    // "First\r\n\r\n Second" yields two paragraphs, "First" and "Second", each
                    // with the comment's style.
                    foreach (string ls in moOldCommentToTransform.Text.Split(Convert.ToChar("\n")))
                    {
                        if (!String.IsNullOrEmpty(ls.Trim()))
                        {
                            UserParagraph lrUserParagraph = new UserParagraph();
                            lrUserParagraph.Style = moOldCommentToTransform.Style;
                            lrUserParagraph.Text = ls.Trim();
                            // The paragraph list is created on the first non-blank line, so a
                            // comment with only blank lines leaves Paragraphs as whatever the new
                            // individualization starts with.
                            if (lrBlockIndividualization.Paragraphs == null)
                            {
                                lrBlockIndividualization.Paragraphs = new List<UserParagraph>();
                            }
                            lrBlockIndividualization.Paragraphs.Add(lrUserParagraph);
                        }
                    }
                    // Individualisierung enthält inzwischen die Text, die zuvor im Kommentar waren
                    if (this is ParagraphItem)
                    {
                        // Paragraph, list and table items take the individualization with the old
                        // comment's date and login directly; each branch also clears the pending
                        // comment.
                        ParagraphItem lrParagraphItem = (ParagraphItem)this;
                        lrParagraphItem.BlockIndividualization = lrBlockIndividualization;
                        lrParagraphItem.IndividualizationModifyDate = mdOldCommentModifyDateTime;
                        lrParagraphItem.IndividualizationModifyWinLogin = msOldCommentModifyWinLogin;
                        moOldCommentToTransform = null;
                    }
                    else if (this is ListItem)
                    {
                        ListItem lrListItem = (ListItem)this;
                        lrListItem.BlockIndividualization = lrBlockIndividualization;
                        lrListItem.IndividualizationModifyDate = mdOldCommentModifyDateTime;
                        lrListItem.IndividualizationModifyWinLogin = msOldCommentModifyWinLogin;
                        moOldCommentToTransform = null;
                    }
                    else if (this is TableItem)
                    {
                        TableItem lrTableItem = (TableItem)this;
                        lrTableItem.BlockIndividualization = lrBlockIndividualization;
                        lrTableItem.IndividualizationModifyDate = mdOldCommentModifyDateTime;
                        lrTableItem.IndividualizationModifyWinLogin = msOldCommentModifyWinLogin;
                        moOldCommentToTransform = null;
                    }
                    else if (this is ChartItem || this is ImageItem)
                    {
                        // Chart and image items go through the Set helpers, which dispatch on type
                        // again to reach the same three properties.
                        SetIndividualization(lrBlockIndividualization);
                        SetIndividualizationModifyDate(mdOldCommentModifyDateTime);
                        SetIndividualizationWinLogin(msOldCommentModifyWinLogin);
                        moOldCommentToTransform = null;
                    }
                    else
                    {
                        // Only paragraph, list, table, chart and image items can take the converted
                        // individualization; every other item type fails here.
                        throw new Exception("Nicht abgehandelte Transformation bei Bookmarks!");
                    }
                }
                // Logged only after a conversion finished; exceptions above skip it.
                moLogger.Info("Alter Kommentar konvertieren nach 1.1");
            }
		}

		/// <summary>
		/// Login des User, der Kommentar geändert hat
		/// </summary>
		public string CommentModifyWinLogin
		{
			// The getter always returns null, so the stored login is never read back here; the
			// setter keeps the value only for TransformOldComment.
			get{return null;}
			set
			{
				// Both branches store the value in the same field, so the item's type has no
				// effect on what is kept.
				if (this is BaseClassVariableItem)
				{
					// Kommentar vom BaseItem bereitstellen, aber nicht ändern
					// dazu den Wert in ein Property speichern, der nicht serializiert wird
					msOldCommentModifyWinLogin = value;
				}
				else
				{
                    msOldCommentModifyWinLogin = value;
				}
			}
		}

        public DateTime CommentModifyDateTime
        {
            // Always returns DateTime.MinValue; the value set is kept in
            // mdOldCommentModifyDateTime for TransformOldComment.
            get { return new DateTime(); }
            set
            {
                if (this is BaseClassVariableItem)
                {
                    // Kommentar vom BaseItem bereitstellen, aber nicht ändern
                    // dazu den Wert in ein Property speichern, der nicht serializiert wird
                    mdOldCommentModifyDateTime = value;
                }
                else
                {
                    mdOldCommentModifyDateTime = value;
                }
            }
        }

		/// <summary>
		/// Kommentar
		/// </summary>
		public NodeComment Comment
		{
			// Reading Comment always yields null; setting it parks the value in
			// moOldCommentToTransform until TransformOldComment runs.
			get{return null;}
			set
			{
				if (this is BaseClassVariableItem)
				{
					// Kommentar vom BaseItem bereitstellen, aber nicht ändern
					// dazu den Wert in ein Property speichern, der nicht serializiert wird
					moOldCommentToTransform = value;
				}
				else
				{
					moOldCommentToTransform = value;
				}
			}
		}
		#endregion


		#region Note

		/// <summary>
		/// Login des User, der Kommentar geändert hat
		/// </summary>
		public string NoteModifyWinLogin
		{
			// Note, external references and adaption flags each carry their own login and date
			// pair; setting one of them does not stamp its pair.
			get{ return _NoteUsername; }
			set	{ _NoteUsername = value; }
		}

		/// <summary>
		/// Datum an dem der Kommentar geändert wurde
		/// </summary>
		public DateTime NoteModifyDateTime
		{
			get{ return _NoteChangeDate; }
			set	{ _NoteChangeDate = value; }
		}

		/// <summary>
		/// Notizen 
		/// </summary>
		public NodeNote Note
		{
			// Null means the item has no note; HasNote and GetNotesCount rely on that.
			get{return _Note;}
			set	{_Note = value;}
		}
		
		#endregion

		#region ExternalReferences

        /// <summary>
        /// Login des User, der Kommentar geändert hat
        /// </summary>
        public string ExternalReferencesModifyWinLogin
        {
            get { return _ExternalReferencesUsername; }
            set { _ExternalReferencesUsername = value; }
        }

        /// <summary>
        /// Datum an dem der Kommentar geändert wurde
        /// </summary>
        public DateTime ExternalReferencesModifyDateTime
        {
            get { return _ExternalReferencesChangeDate; }
            set { _ExternalReferencesChangeDate = value; }
        }

		/// <summary>
		/// Externe Referenzen
		/// </summary>
        public NodeExternalReferences ExternalReferences
		{
			// Null means no external references; HasExternalReferences and
			// GetExternalReferencesCount rely on that. This setter has no root-item check, unlike
			// SetExternalReferences.
			get {return _ExternalReferences;}
			set { _ExternalReferences = value; }
		}

		/// <summary>
		/// Login des User, der Kommentar geändert hat
		/// </summary>
		public string AdaptionFlagsModifyWinLogin
		{
			get{ return _AdaptionFlagsUsername; }
			set	{ _AdaptionFlagsUsername = value; }
		}

		/// <summary>
		/// Datum an dem der Kommentar geändert wurde
		/// </summary>
		public DateTime AdaptionFlagsModifyDateTime
		{
			get{ return _AdaptionFlagsChangeDate; }
			set	{ _AdaptionFlagsChangeDate = value; }
		}

		/// <summary>
		/// Markierungen für Anpassungen
		/// </summary>
		public AdaptionItemFlags AdaptionFlags
		{
			// Null means no adaption flags; HasAdaptionFlags tests exactly that.
			get {return _AdaptionFlags;}
			set {_AdaptionFlags = value;}
		}
	


		#endregion

		#region Permissions

		/// <summary>
		/// Permissions, die auf Hauptelementen zusätzlich gehalten werden
		/// </summary>
		public List<BasePermission> Permissions
		{
			// Unchecked storage; may be null when none were assigned.
			get { return _Permissions; }
			set { _Permissions = value; }
		}

		/// <summary>
		/// Can be set on its own, for example from serialized data, without DeclarationNode being
		/// filled; the setter below keeps both in step.
		/// </summary>
		public Guid DeclarationNodeKey
		{
			get { return _DeclarationNodeKey; }
			set { _DeclarationNodeKey = value; }
		}

		/// <summary>
		/// Methode wird nach dem Import aufgerufen (ImportClass), damit hier eine connected Node hinterlegt werden kann,
		/// auch beim Löschen muss das gefüllt sein!
		/// <remarks>wichtig damit auch die _OldStructureVersion handler richtig gesetzt werden :-)
		/// damit sich beim Anlegen von Declarationen nicht der StructureVersionhandler "aufbläst"</remarks>
		/// </summary>
        [XmlIgnore]
		public BaseNode DeclarationNode
		{
			// Not serialized; has to be assigned again after loading, by CreateNewDeclarationNode
			// or CreateNewDeclarationNodeWith or directly.
			get {return _DeclarationNode;}
			set 
			{
				// value must not be null, because its Key is read right after; assigning null
				// throws a NullReferenceException after the node field has already been cleared.
				_DeclarationNode = value;
				_DeclarationNodeKey = value.Key;
			}
		}

		[XmlIgnore]
		public Datastore Datastore
		{
			// Assigned from outside; nothing in this class sets it.
			get { return _Datastore; }
			set { _Datastore = value; }
		}
		#endregion

		#region DeleteFunctions

		/// <summary>
		/// True when the node sits in a document or dialog tree, or in a parameter tree whose
		/// owning function item is itself referenced, directly or through further functions, from
		/// such a tree.
		/// </summary>
		private bool RecHasDocumentOrDialogScope(BaseNode poNode)
		{
			if(poNode.RootNode is DocumentTreeRootNode || poNode.RootNode is DialogTreeRootNode)
			{
				return true;
			}
			else
			{
				if(poNode.RootNode is ParameterTreeRootNode)
				{
					ParameterTreeRootNode loRootNode = (ParameterTreeRootNode) poNode.RootNode; 
					// Assumes the holder of a parameter tree is a BaseClassFunctionItem; any other
					// holder throws an InvalidCastException.
					BaseClassFunctionItem loFunctionItem = ((BaseClassFunctionItem)loRootNode.Tree.TreeHolder);
					foreach (BaseNode loNodeRef in loFunctionItem.NodesRefHandler.References.Values)
					{
						if(RecHasDocumentOrDialogScope(loNodeRef))
						{
							return true;
						}
					}
				}
			}
			return false;
		}

		/// <summary>
		/// True as soon as any node referencing this item reaches document or dialog scope; an item
		/// with no references returns false.
		/// </summary>
		public bool xHasDocumentOrDialogScope()
		{
			foreach (BaseNode loNode in NodesRefHandler.References.Values)
			{
				if(RecHasDocumentOrDialogScope(loNode))
				{
					return true;
				}
			}

			return false;
		}

		#endregion

		/// <summary>
		/// The single pipe evaluates all five type tests, but the result is the same as with
		/// short-circuit or: true only for paragraph, table, chart, list and image items.
		/// </summary>
		public bool CanUserIndividualizeParagraph()
		{
			bool lbRetVal = false;
			lbRetVal = false;
			if (this is ParagraphItem | this is TableItem | this is ChartItem | this is ListItem | this is ImageItem)
			{
				lbRetVal = true;
			}
			return lbRetVal;
		}

		/// <summary>
		/// Delegates to the concrete item's HasParagraphIndividualization; every other type returns
		/// false from the first check.
		/// </summary>
		public bool HasIndividualizedParagraphs()
		{
			bool lbRetVal = false;
			lbRetVal = false;
			if (!CanUserIndividualizeParagraph())
			{
				return false;
			}
			if (this is ParagraphItem)
			{
				return ((ParagraphItem)this).HasParagraphIndividualization();
			}
			else if (this is TableItem)
			{
                return ((TableItem)this).HasParagraphIndividualization();
			}
			else if (this is ChartItem)
			{
                return ((ChartItem)this).HasParagraphIndividualization();
			}
			else if (this is ListItem)
			{
                return ((ListItem)this).HasParagraphIndividualization();
			}
			else if (this is ImageItem)
			{
                return ((ImageItem)this).HasParagraphIndividualization();
			}
			return lbRetVal;
		}

		/// <summary>
		/// Returns the BlockIndividualization of the five supporting item types and null for all
		/// others.
		/// </summary>
		public BlockIndividualization GetIndividualization()
		{
			BlockIndividualization lrRetVal = null;
			lrRetVal = null;
			if (this is ParagraphItem)
			{
				return ((ParagraphItem)this).BlockIndividualization;
			}
			else if (this is TableItem)
			{
				return ((TableItem)this).BlockIndividualization;
			}
			else if (this is ChartItem)
			{
				return ((ChartItem)this).BlockIndividualization;
			}
			else if (this is ListItem)
			{
				return ((ListItem)this).BlockIndividualization;
			}
			else if (this is ImageItem)
			{
				return ((ImageItem)this).BlockIndividualization;
			}
			return lrRetVal;
		}
		/// <summary>
		/// For item types other than the five supporting ones the call does nothing, with no
		/// exception.
		/// </summary>
		public void SetIndividualization(BlockIndividualization poIndividualization)
		{
			if (this is ParagraphItem)
			{
				((ParagraphItem)this).BlockIndividualization = poIndividualization;
			}
			else if (this is TableItem)
			{
				((TableItem)this).BlockIndividualization = poIndividualization;
			}
			else if (this is ChartItem)
			{
				((ChartItem)this).BlockIndividualization = poIndividualization;
			}
			else if (this is ListItem)
			{
				((ListItem)this).BlockIndividualization = poIndividualization;
			}
			else if (this is ImageItem)
			{
				((ImageItem)this).BlockIndividualization = poIndividualization;
			}
		}
		/// <summary>
		/// Returns the stored date for the five supporting types and DateTime.MinValue for the
		/// rest.
		/// </summary>
		public DateTime GetIndividualizationModifyDate()
		{
			DateTime ldRetVal;
			ldRetVal = new DateTime();
			ldRetVal = new DateTime();
			if (this is ParagraphItem)
			{
				return ((ParagraphItem)this).IndividualizationModifyDate;
			}
			else if (this is TableItem)
			{
				return ((TableItem)this).IndividualizationModifyDate;
			}
			else if (this is ChartItem)
			{
				return ((ChartItem)this).IndividualizationModifyDate;
			}
			else if (this is ListItem)
			{
				return ((ListItem)this).IndividualizationModifyDate;
			}
			else if (this is ImageItem)
			{
				return ((ImageItem)this).IndividualizationModifyDate;
			}
			return ldRetVal;
		}

		/// <summary>
		/// Silently ignored for item types that cannot be individualized.
		/// </summary>
		public void SetIndividualizationModifyDate(DateTime pdDateTime)
		{
			if (this is ParagraphItem)
			{
				((ParagraphItem)this).IndividualizationModifyDate = pdDateTime;
			}
			else if (this is TableItem)
			{
				((TableItem)this).IndividualizationModifyDate = pdDateTime;
			}
			else if (this is ChartItem)
			{
				((ChartItem)this).IndividualizationModifyDate = pdDateTime;
			}
			else if (this is ListItem)
			{
				((ListItem)this).IndividualizationModifyDate = pdDateTime;
			}
			else if (this is ImageItem)
			{
				((ImageItem)this).IndividualizationModifyDate = pdDateTime;
			}
		}

		/// <summary>
		/// Returns the stored login for the five supporting types; every other type gets an empty
		/// string, not null.
		/// </summary>
		public string GetIndividualizationWinLogin()
		{
			string lsRetVal = null;
			lsRetVal = "";
			if (this is ParagraphItem)
			{
				return ((ParagraphItem)this).IndividualizationModifyWinLogin;
			}
			else if (this is TableItem)
			{
				return ((TableItem)this).IndividualizationModifyWinLogin;
			}
			else if (this is ChartItem)
			{
				return ((ChartItem)this).IndividualizationModifyWinLogin;
			}
			else if (this is ListItem)
			{
				return ((ListItem)this).IndividualizationModifyWinLogin;
			}
			else if (this is ImageItem)
			{
				return ((ImageItem)this).IndividualizationModifyWinLogin;
			}
			return lsRetVal;
		}
		/// <summary>
		/// Silently ignored for item types that cannot be individualized.
		/// </summary>
		public void SetIndividualizationWinLogin(string psWinLogin)
		{
			if (this is ParagraphItem)
			{
				((ParagraphItem)this).IndividualizationModifyWinLogin = psWinLogin;
			}
			else if (this is TableItem)
			{
				((TableItem)this).IndividualizationModifyWinLogin = psWinLogin;
			}
			else if (this is ChartItem)
			{
				((ChartItem)this).IndividualizationModifyWinLogin = psWinLogin;
			}
			else if (this is ListItem)
			{
				((ListItem)this).IndividualizationModifyWinLogin = psWinLogin;
			}
			else if (this is ImageItem)
			{
				((ImageItem)this).IndividualizationModifyWinLogin = psWinLogin;
			}
		}

		#region ExtRefs
		/// <summary>
		/// Root items keep their value untouched; every other item drops its external references to
		/// null.
		/// </summary>
		public void ClearExternalReferences()
		{
			if (CanAddExternalReferences())
			{
				ExternalReferences = null;
			}
		}

		/// <summary>
		/// Only tests for a non-null reference set; an empty set still counts as present.
		/// </summary>
		public bool HasExternalReferences()
		{
			if (ExternalReferences != null)
			{
				return true;
			}
			return false;
		}
		/// <summary>
		/// Counts references in class, dialog and document trees, not the external references
		/// themselves; for example two document-tree nodes and one parameter-tree node give 2, and
		/// any item without ExternalReferences gives 0.
		/// </summary>
		public int GetExternalReferencesCount()
		{
			int llRetVal = 0;
			if (ExternalReferences != null)
			{
                foreach (BaseNode loNode in NodesRefHandler.References.Values)
				{
					if (loNode.RootNode is ClassTreeRootNode || loNode.RootNode is DialogTreeRootNode || loNode.RootNode is DocumentTreeRootNode)
					{
						llRetVal++;
					}
				}
			}
			return llRetVal;
		}
		/// <summary>
		/// Same counting rule as GetExternalReferencesCount, gated on Note instead.
		/// </summary>
		public int GetNotesCount()
		{
			int llRetVal = 0;
			if (Note != null)
			{
                foreach (BaseNode loNode in NodesRefHandler.References.Values)
				{
					if (loNode.RootNode is ClassTreeRootNode || loNode.RootNode is DialogTreeRootNode || loNode.RootNode is DocumentTreeRootNode)
					{
						llRetVal++;
					}
				}
			}
			return llRetVal;
		}

		/// <summary>
		/// Document, class and dialog root items cannot take external references; the getters and
		/// setters below throw for exactly these three types.
		/// </summary>
		public bool CanAddExternalReferences()
		{
			if (this is DocumentRootItem | this is ClassRootItem | this is DialogRootItem)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Unlike the ExternalReferences property, these accessors enforce the root-item rule by
		/// throwing.
		/// </summary>
		public NodeExternalReferences GetExternalReferences()
		{
			if (this is DocumentRootItem | this is ClassRootItem | this is DialogRootItem)
			{
				throw new Exception("Externe Referenzen sind auf Hauptelementen nicht erlaubt");
			}
			else
			{
				return ExternalReferences;
			}
		}
		public void SetExternalReferences(NodeExternalReferences poExternalRefs)
		{
			if (this is DocumentRootItem | this is ClassRootItem | this is DialogRootItem)
			{
				throw new Exception("Externe Referenzen sind auf Hauptelementen nicht erlaubt");
			}
			else
			{
				ExternalReferences = poExternalRefs;
			}
		}

		public DateTime GetExternalReferencesModifyDate()
		{
			if (this is DocumentRootItem | this is ClassRootItem | this is DialogRootItem)
			{
				throw new Exception("Externe Referenzen sind auf Hauptelementen nicht erlaubt");
			}
			else
			{
				return ExternalReferencesModifyDateTime;
			}
		}
		public void SetExternalReferencesModifyDate(DateTime pdDateTime) 
		{
			if (this is DocumentRootItem | this is ClassRootItem | this is DialogRootItem)
			{
				throw new Exception("Externe Referenzen sind auf Hauptelementen nicht erlaubt");
			}
			else
			{
				ExternalReferencesModifyDateTime = pdDateTime;
			}
		}

		public string GetExternalReferencesWinLogin()
		{
			if (this is DocumentRootItem | this is ClassRootItem | this is DialogRootItem)
			{
				throw new Exception("Externe Referenzen sind auf Hauptelementen nicht erlaubt");
			}
			else
			{
				return ExternalReferencesModifyWinLogin;
			}
		}
		public void SetExternalReferencesWinLogin(string psWinLogin)
		{
			if (this is DocumentRootItem | this is ClassRootItem | this is DialogRootItem)
			{
				throw new Exception("Externe Referenzen sind auf Hauptelementen nicht erlaubt");
			}
			else
			{
				ExternalReferencesModifyWinLogin = psWinLogin;
			}
		}



		#endregion
		#region Notizen


		/// <summary>
		/// Null checks only; an empty note or flag set still counts as present.
		/// </summary>
		public bool HasAdaptionFlags()
		{
			if (AdaptionFlags != null)
			{
				return true;
			}
			return false;
		}

		public bool HasNote()
		{
			if (Note != null)
			{
				return true;
			}
			return false;
		}
		/// <summary>
		/// Same root-item rule as CanAddExternalReferences.
		/// </summary>
		public bool CanAddNote()
		{
			if (this is DocumentRootItem | this is ClassRootItem | this is DialogRootItem)
			{
				return false;
			}
			return true;
		}
		#endregion

		/// <summary>
		/// Collects the nodes referencing this item inside the given tree; returns null, not an
		/// empty list, when none match, so callers must test for null.
		/// </summary>
		public List<BaseNode> GetNodeRefsByRoot(BaseTreeRootNode poRootNode)
		{
			List<BaseNode> loBaseNode = null;
			loBaseNode = new List<BaseNode>();
			foreach (BaseNode loNode in NodesRefHandler.References.Values)
			{
				if (loNode.RootNode.Equals(poRootNode))
				{
					loBaseNode.Add(loNode);
				}
			}
			if (loBaseNode.Count <= 0)
			{
				loBaseNode = null;
			}
			return loBaseNode;
		}

		/// <summary>
		/// Fügt eine Referenz zum Item hinzu wenn diese noch gar nicht existiert
		/// died sollte nie für Document oder Dialog-Variablen funktionieren !!!
		/// </summary>
		public virtual void AddNodeReference(BaseNode poNode, bool replaceIfKeyExists=false)
		{
			// Linear scan for a node with the same key; with replaceIfKeyExists the old entry is
			// removed and the new one added, otherwise the existing entry stays and the call does
			// nothing.
			ValbeTo.Logging.TraceEnterMethods();

			bool lbCanAdd = true;
			NodesRefHandler loNodesRefHandler = NodesRefHandler;
			foreach (KeyValuePair<Guid, BaseNode> loKvp in loNodesRefHandler.References)
			{
				if (loKvp.Key == poNode.Key)
				{
                    if (replaceIfKeyExists)
                    {
                        // Removing during the loop is followed straight by break, so the
                        // enumeration is never continued over the changed collection.
                        loNodesRefHandler.References.Remove(loKvp.Key);
                        break;
                    }
                    else 
                    {
                        lbCanAdd = false;
                        break;
                    }
				}	
			}

			if(lbCanAdd)
			{
				loNodesRefHandler.References.Add(poNode.Key, poNode);
			}

            ValbeTo.Logging.TraceLeaveMethods();
		}

		/// <summary>
		/// Removes the entry stored under the key; CreateNewReferenceNodeWith uses it to drop its
		/// probe node.
		/// </summary>
		public void RemoveNodeReference(Guid poNodeRefKey)
		{
			ValbeTo.Logging.TraceEnterMethods();

			NodesRefHandler.References.Remove(poNodeRefKey);
			
            ValbeTo.Logging.TraceLeaveMethods();
		}

		/// <summary>
		/// Prefers Text; if Text is null, empty or whitespace, falls back to
		/// DisplayNameOrType(false).
		/// </summary>
		public string GetDisplayableName()
		{
			string lsRetval = null;
			ValbeTo.Logging.TraceEnterMethods();
			if (string.IsNullOrWhiteSpace(Text))
			{
				lsRetval = DisplayNameOrType(false);
			}
			else
			{
				lsRetval = Text;
			}
            ValbeTo.Logging.TraceLeaveMethods();

			return lsRetval;
		}

		
		/// <summary>
		/// Recursive step for IsUsedInTree: checks every node referencing poItemToCheck and follows
		/// parameter trees on to their holders.
		/// </summary>
		private bool IsUsedInTreeRec(BaseItem poItemToCheck, BaseTreeRootNode poRootToFind)
		{
			foreach(BaseNode loNode in poItemToCheck.NodesRefHandler.References.Values)
			{
				if(loNode.RootNode.Equals(poRootToFind))
				{
					return true;
				}
				// Applied per reference, so any checked item whose declaration node is an IfNode
				// and that has at least one reference counts as used in every tree; an item with
				// no references returns false.
				if (poItemToCheck.DeclarationNode is IfNode)
				{
					// If hier immer zutreffend, da immer kompiliert und es Variablen sein können, die in mehreren Roots verwendet werden
					return true;
				}

				if(loNode.RootNode is ParameterTreeRootNode)
				{
					ParameterTreeRootNode loRootNode = (ParameterTreeRootNode) loNode.RootNode; 
					// Follows the holder of the parameter tree; a chain of holders that leads back
					// to an earlier one keeps recursing.
					if(IsUsedInTreeRec(loRootNode.Tree.TreeHolder, poRootToFind))
					{
						return true;
					}
				}
			}
						
			return false;
		}

		/// <summary>
		/// Entry point: true if a node referencing this item lies in poRootToFind, directly or
		/// through parameter-tree holders reached by IsUsedInTreeRec.
		/// </summary>
		public bool IsUsedInTree(BaseTreeRootNode poRootToFind)
		{
			bool lbRetval = false; 
			foreach(BaseNode loNode in NodesRefHandler.References.Values)
			{
				if(loNode.RootNode.Equals(poRootToFind))
				{
					lbRetval = true;
					break;
				}
				// The IfNode shortcut is not applied to this item itself, only to the holders
				// reached through parameter trees.
				if(loNode.RootNode is ParameterTreeRootNode)
				{
					ParameterTreeRootNode loRootNode = (ParameterTreeRootNode) loNode.RootNode; 
					lbRetval = IsUsedInTreeRec(loRootNode.Tree.TreeHolder, poRootToFind);
					if(lbRetval)
					{
						break;
					}

				}
			}

			return lbRetval;
		}
	}
}
