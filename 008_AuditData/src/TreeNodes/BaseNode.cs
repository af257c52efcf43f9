/*
 * Links tree nodes in the document, dialog, class and parameter trees to datastore items and to
 * their parent branch, and answers questions about a node's position, state and links. Each node
 * reaches its item through an ItemRefHandler and its parent through a ParentNodeRefHandler. Item,
 * ItemKey, HasItemRef and ParentNode read those handlers and fall back to null or Guid.Empty while
 * they are unset. Recursive helpers walk up through ParentNode to test if/else activity or find
 * ancestors, or down through BaseBranchNode.Nodes to collect logins, permissions, runtime errors
 * and keys. Style and justification helpers feed document output, and GetDependency2JumpPoints
 * builds a tree of jump points listing a node's predecessors and successors across the trees.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Xml.Serialization;
using NLog;
using ValbeTo;
using ExpressionEvaluator;
using ExpressionEvaluator.Deklarations.Classes;
using AuditData.Handler;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Branches;
using AuditData.TreeNodes.Contents;
using AuditData.TreeNodes.ClassElements;
using AuditData.Permissions;
using AuditData.Exceptions;
using AuditData.Serializer;
using AuditData.TreeNodes.Branches;

namespace AuditData.TreeNodes
{
  /// <summary>
  /// XmlInclude lets XmlSerializer write and read derived node types when they are held through a
  /// BaseNode-typed reference.
  /// </summary>
  [XmlInclude(typeof(BaseBranchNode))]
  [XmlInclude(typeof(BaseContentNode))]
  [Serializable]
  public abstract class BaseNode
  {
    /// <summary>
    /// Identity of the node within its tree. FindNodeByKey, CorrespondsSearchText, MoveNode and the
    /// parent handler's key all rely on it, and it stays Guid.Empty until assigned through Key.
    /// </summary>
    private Guid _Key = Guid.Empty;
    /// <summary>
    /// Link to the datastore item. HasItemRef is false while this is null or its reference key is
    /// Guid.Empty, and Item and ItemKey then return null and Guid.Empty.
    /// </summary>
    private ItemRefHandler _ItemRefHandler = null;
    /// <summary>
    /// Link to the parent branch. ParentNode returns null while this is unset, and that null ends
    /// every upward walk in this class.
    /// </summary>
    private ParentNodeRefHandler _ParentNodeRefHandler = null;
    /// <summary>
    /// Assigned from outside through RootNode. MoveNode and GetDependency2JumpPoints dereference it
    /// without a null check, so it must be set before they run.
    /// </summary>
    private BaseTreeRootNode _RootNode = null;

    /// <summary>
    /// Marked NonSerialized, so binary serialization skips it and it is never carried over into a
    /// deserialized node.
    /// </summary>
    [NonSerialized]
    protected object _Tag = new object();

    /// <summary>
    /// GUI-side tag. ClearItemRefHandlerRec resets it to null, and serialization does not keep it.
    /// </summary>
    [NonSerialized]
    private object _GUITag = null;

    /// <summary>
    /// Ordering value for the flattened tree. The jump point constructors below receive it as their
    /// last argument, and the dependency groups are later sorted by OrderIndex.
    /// </summary>
    [NonSerialized]
    private double _FlatTreeOrder = 0.0;

    /// <summary>
    /// Each concrete node type supplies its own logger.
    /// </summary>
    protected abstract Logger moLogger
    {
      get;
    }

    /// <summary>
    /// Derived nodes attach their item here. The protected generic overload further down does the
    /// datastore lookup and the type check that an implementation can call.
    /// </summary>
    internal abstract void SetItemReferenceHandler(Guid poItemKey, Handler.Datastore poDatastore, bool pbAddNodeReference = true);

    public abstract Type GetItemType();

    #region constructors
    protected BaseNode()
      : base()
    {
    }
    #endregion constructors

    #region private funcs

    /// <summary>
    /// Starts at the given node and climbs through ParentNode, returning the first If or Else node
    /// met whose condition is false. An IfNode with no item counts as active. The climb stops at a
    /// BaseTreeRootNode or at a missing parent and then returns null. Example: a paragraph below
    /// inactive IfNode A, which sits below inactive IfNode B, returns A because A is met first.
    /// </summary>
    private BaseNode getHighestInactiveSwitchNodeRec(BaseNode poADNode)
    {
      if (poADNode == null)
        return null;

      if (poADNode is IfNode)
      {
        if (poADNode.Item != null && !((IfItem)poADNode.Item).GetIfResult())
          return poADNode;
      }
      else if (poADNode is ElseNode)
      {
        if (!((ElseNode)poADNode).GetElseResult())
          return poADNode;
      }
      if (poADNode is BaseTreeRootNode)
        return null;

      return getHighestInactiveSwitchNodeRec(poADNode.ParentNode);
    }

    /// <summary>
    /// Gibt die oberste nichtaktive Verzweigung wenn vorhanden sonst null
    /// </summary>
    /// <returns></returns>
    public BaseNode GetHighestInactiveNode()
    {
      // The walk includes this node, so an inactive If or Else node returns itself.
      return getHighestInactiveSwitchNodeRec(this);
    }

    /// <summary>
    /// Returns true only when no If or Else node from the start node up to the root evaluates to
    /// false. A null start or the root returns true, and an IfNode without an item is treated as
    /// active.
    /// </summary>
    private bool isIfChainActiveForNodeRec(BaseNode poADNode)
    {
      if (poADNode == null)
        return true;

      if (poADNode is IfNode)
      {
        IfItem loIFItem = (IfItem)poADNode.Item;
        if (loIFItem != null)
        {
          if (!loIFItem.GetIfResult())
            return false;
        }
      }
      else if (poADNode is ElseNode)
      {
        if (!((ElseNode)poADNode).GetElseResult())
          return false;
      }

      if (poADNode is BaseTreeRootNode)
        return true;

      return isIfChainActiveForNodeRec(poADNode.ParentNode);
    }

    public bool IsIfChainActiveForNode()
    {
      // The walk starts at the parent, so this node's own If or Else condition does not count.
      // Example: an inactive IfNode directly under the root returns true for itself, while each of
      // its children returns false.
      return isIfChainActiveForNodeRec(this.ParentNode);
    }

    /// <summary>
    /// Depth-first collection of the ValueModifyWinLogin values of class variable nodes. Empty
    /// logins are skipped and each login is added once, in order of first appearance. The cast
    /// assumes that every variable node carries a BaseClassVariableItem.
    /// </summary>
    private void getDistinctValueModifWinLoginsRec(BaseNode poNode, List<string> result)
    {
      if (poNode is BaseClassVariableNode)
      {
        BaseClassVariableItem loItem = (BaseClassVariableItem)(poNode.Item);
        if (loItem.ValueModifyWinLogin != "" && result.Contains(loItem.ValueModifyWinLogin) == false)
          result.Add(loItem.ValueModifyWinLogin);
      }

      if (poNode is BaseBranchNode)
      {
        foreach (BaseNode loNoteToCheck in ((BaseBranchNode)poNode).Nodes)
        {
          // The child is passed both as the receiver and as the argument, so poNode and this are
          // the same node at every level.
          loNoteToCheck.getDistinctValueModifWinLoginsRec(loNoteToCheck, result);
        }
      }
    }

    /// <summary>
    /// Builds a fresh list on each call, starting the walk at this node.
    /// </summary>
    public List<string> GetDistinctValueModifWinLoginsRecursivly()
    {
      List<string> loResult = new List<string>();

      this.getDistinctValueModifWinLoginsRec(this, loResult);

      return loResult;
    }

    /// <summary>
    /// Depth-first collection of permissions from class variable items, deduplicated by
    /// LegitimatedID. The first permission seen for an ID is kept and later ones with the same ID
    /// are dropped even if their other properties differ. Example: variable X grants ID 5 read, and
    /// variable Y grants ID 5 write and ID 7. The result holds X's ID 5 entry and Y's ID 7 entry.
    /// </summary>
    private void getDistinctPermissionRec(BaseNode poNode, List<BasePermission> result)
    {
      if (poNode is BaseClassVariableNode)
      {
        BaseClassVariableItem loItem = (BaseClassVariableItem)(poNode.Item);
        if (loItem.Permissions != null)
        {
          foreach (BasePermission loPerm in loItem.Permissions)
          {
            if (result.Where(item => item.LegitimatedID == loPerm.LegitimatedID).Count() <= 0)
              result.Add(loPerm);
          }
        }
      }

      if (poNode is BaseBranchNode)
      {
        foreach (BaseNode loNoteToCheck in ((BaseBranchNode)poNode).Nodes)
        {
          loNoteToCheck.getDistinctPermissionRec(loNoteToCheck, result);
        }
      }
    }

    /// <summary>
    /// Builds a fresh list per call. The list holds the permission objects themselves, not copies
    /// made here.
    /// </summary>
    public List<BasePermission> GetDistinctPermissionsRecursivly()
    {
      List<BasePermission> loResult = new List<BasePermission>();

      this.getDistinctPermissionRec(this, loResult);

      return loResult;
    }

    /// <summary>
    /// Matches only when key searching is on and the key equals the search text after leading '{'
    /// and trailing '}' are stripped from both sides and both are lowercased. Example: a key of
    /// 3f2a... matches "{3F2A...}". On a match, rsFindText receives Key.ToString(). Derived nodes
    /// can extend the check by overriding.
    /// </summary>
    public virtual bool CorrespondsSearchText(string psTempPath, string psText, bool pbSearchInKeys, bool pbSearchInTextProperties, ref string rsFindText)
    {
      if (pbSearchInKeys == true)
      {
        if (Key.ToString().TrimStart(new char[] { '{' }).TrimEnd(new char[] { '}' }).ToLower() == psText.TrimStart(new char[] { '{' }).TrimEnd(new char[] { '}' }).ToLower())
        {
          rsFindText = Key.ToString();
          return true;
        }
      }
      return false;
    }

    /// <summary>
    /// Decides whether the node contributes visible content, and the order of the checks sets the
    /// result. PropertyOverloadTextNode and SectionNode return false. AdaptionParagraphNode and any
    /// non-branch node return true. A branch whose item has adaption flags that do not hide it
    /// returns true before its If or Else condition is looked at. An inactive If or Else returns
    /// false. Any other branch is active if at least one child is active, so an empty branch
    /// returns false.
    /// </summary>
    public bool HasActiveSubNodes()
    {
      bool lbResult = false;

      if (this is PropertyOverloadTextNode)
        return false;
      if (this is SectionNode)
        return false;
      if (this is AdaptionParagraphNode)
        return true;
      if (!(this is BaseBranchNode))
        return true;

      if (Item.HasAdaptionFlags() && !Item.AdaptionFlags.HideInDocumentFlag)
        return true;

      if (this is ElseNode && !((ElseNode)this).GetElseResult())
        return false;
      if (this is IfNode && !((IfNode)this).Item.GetIfResult())
        return false;

      // Stops at the first active child, because one active child is enough.
      foreach (BaseNode loNode in ((BaseBranchNode)this).Nodes)
      {
        lbResult = loNode.HasActiveSubNodes();
        if (lbResult)
          break;
      }

      return lbResult;
    }

    /// <summary>
    /// Lokalisiert rekursiv die Anzahl Fehler der untergeordneten Funktionsnodes (Runtime-Fehler)
    /// </summary>
    /// <param name="poNoteToCheck"></param>
    /// <returns></returns>
    private int recRuntimeErrorCount(BaseNode poNoteToCheck)
    {
      int liResult = 0;
      
      if (poNoteToCheck.Item is BaseClassFunctionItem)
      {
        if (((BaseClassFunctionItem)poNoteToCheck.Item).LastRuntimeMethodException != null)
          liResult++;
      }

      if (poNoteToCheck is BaseBranchNode)
      {
        foreach (BaseNode loNote in ((BaseBranchNode)poNoteToCheck).Nodes)
        {
          liResult += this.recRuntimeErrorCount(loNote);
        }
      }

      return liResult;
    }

    /// <summary>
    /// Lokalisiert rekursiv die Anzahl Fehler der untergeordneten Funktionsnodes (Runtime-Fehler)
    /// </summary>
    /// <returns></returns>
    public int RuntimeErrorCount()
    {
      return recRuntimeErrorCount(this);
    }

    /// <summary>
    /// Only paragraph and table cell nodes carry a justification, taken from their item. Every
    /// other node returns the enum's default value.
    /// </summary>
    public lanneTec.Document.Generators.DOCXGenerator.JustificationTypes GetTextJustification()
    {
      lanneTec.Document.Generators.DOCXGenerator.JustificationTypes ldJustification = default(lanneTec.Document.Generators.DOCXGenerator.JustificationTypes);

      ldJustification = default(lanneTec.Document.Generators.DOCXGenerator.JustificationTypes);
      if (this is BaseBranchNode)
      {
        if (this is TableCellNode)
        {
          ldJustification = ((TableCellItem)Item).Justification;
        }
        else if (this is ParagraphNode)
        {
          ldJustification = ((ParagraphItem)Item).Justification;
        }
      }
      return ldJustification;
    }

    /// <summary>
    /// Builds the style name in two steps. First a default is picked from
    /// DocumentBuilder.StyleMapping by node type; the first matching type in the chain wins, and
    /// SectionNode shares the paragraph default. Then, for table cells, paragraphs, lists, chapters
    /// and tables, a non-blank StyleName on the item overrides that default. The result is trimmed,
    /// and an exception is thrown when nothing is left. Finally the placeholders are filled in and
    /// umlaut letters are stripped.
    /// </summary>
    public string GetStyleName(int piLevelReplacement = 0, int piNumberReplacement = 0)
    {
      string lsResult = "";
      DocumentBuilder.DocumentNodeTypeStyleNameMapping lDMapping = DocumentBuilder.StyleMapping;

      if (this is ParagraphNode)
        lsResult = lDMapping.DefaultStyleParagraphNode;
      else if (this is SectionNode)
        lsResult = lDMapping.DefaultStyleParagraphNode;
      else if (this is ChapterNode)
        lsResult = lDMapping.DefaultStyleChapterNode;
      else if (this is ChartNode)
        lsResult = lDMapping.DefaultStyleChartNode;
      else if (this is ImageNode)
        lsResult = lDMapping.DefaultStyleImageNode;
      else if (this is TableNode)
        lsResult = lDMapping.DefaultStyleTableNode;
      else if (this is TableCellNode)
        lsResult = lDMapping.DefaultStyleTableCellNode;
      else if (this is ListNode)
        lsResult = lDMapping.DefaultStyleListNode;
      else if (this is TocNode)
        lsResult = lDMapping.DefaultStyleTOCNode;
      else if (this is TofNode)
        lsResult = lDMapping.DefaultStyleTOFNode;
      else if (this is BlockLabelNode)
        lsResult = lDMapping.DefaultBlockLabelNodes;

      // Only the table cell branch checks StyleName for null. The other branches call Trim on it
      // directly, so their items must carry a non-null StyleName.
      if (this is TableCellNode)
      {
        if(((TableCellItem)Item).StyleName!=null && string.IsNullOrEmpty(((TableCellItem)Item).StyleName.Trim()) == false)
          lsResult = ((TableCellItem)Item).StyleName;
      }
      else if (this is ParagraphNode)
      {
        if (string.IsNullOrEmpty(((ParagraphItem)Item).StyleName.Trim()) == false)
          lsResult = ((ParagraphItem)Item).StyleName;
      }
      else if (this is ListNode)
      {
        if (string.IsNullOrEmpty(((ListItem)Item).StyleName.Trim()) == false)
          lsResult = ((ListItem)Item).StyleName;
      }
      else if (this is ChapterNode)
      {
        if (string.IsNullOrEmpty(((ChapterItem)Item).StyleName.Trim()) == false)
          lsResult = ((ChapterItem)Item).StyleName;
      }
      else if (this is TableNode)
      {
        if (string.IsNullOrEmpty(((TableItem)Item).StyleName.Trim()) == false)
          lsResult = ((TableItem)Item).StyleName;
      }


      // Trimming comes before the empty check, so a style name made only of whitespace counts as
      // missing and throws.
      lsResult = lsResult.Trim();

      if (string.IsNullOrEmpty(lsResult))
        throw new Exception("Kein Style definiert!");

      // Example: "Heading {Level}.{Number}" with piLevelReplacement 2 and piNumberReplacement 3
      // becomes "Heading 2.3". Without arguments both placeholders become "0".
      lsResult = lsResult.Replace("{Level}", piLevelReplacement.ToString());
      lsResult = lsResult.Replace("{Number}", piNumberReplacement.ToString());

      // Drops these letters outright instead of transliterating them. Example: "Übersicht" becomes
      // "bersicht".
      lsResult = lsResult.Replace("Ü", "").Replace("ü", "").Replace("Ä", "").Replace("ä", "").Replace("Ö", "").Replace("ö", "");

      return lsResult;
    }
    #endregion private funcs

    #region public funcs
    /// <summary>
    /// Ev-Klasse mit Elementwerten fuellen/ergaenzen
    /// </summary>
    /// <param name="poEvaluator"></param>
    /// <param name="poEvalClass"></param>
    /// <returns></returns>
    public virtual SharedClass FillExpressionEvaluator(ExpressionEvaluator.Evaluator poEvaluator, SharedClass poEvalClass)
    {
      // An item can be shared by several nodes, and only its declaration node registers it, so
      // each item is registered once. Every other node passes poEvalClass back unchanged.
      if (Item.DeclarationNode.Equals(this))
      {
        return Item.RegisterToExpressionEvaluator(poEvaluator, poEvalClass);
      }
      return poEvalClass;
    }

    public virtual void SetupAfterCompileSuccess()
    {
      // Same declaration-node guard, so the item's post-compile setup runs once per item and not
      // once per referencing node.
      if (Item.DeclarationNode.Equals(this))
      {
        Item.SetupAfterCompileSuccess();
      }
    }

    public virtual void SetExpressionEvaluatorValue()
    {
      // Same guard: only the declaration node pushes the item's current value into the evaluator.
      if (Item.DeclarationNode.Equals(this))
      {
        Item.SetValueToExpressionEvaluator();
      }
    }
    #endregion public funcs

    #region static funcs
    #endregion static funcs

    #region private methods
    #endregion private methods

    /// <summary>
    /// XmlIgnore keeps the root reference out of XML output, so it is not restored when a node is
    /// read back by XmlSerializer.
    /// </summary>
    [XmlIgnore]
    public TreeNodes.Branches.BaseTreeRootNode RootNode
    {
      get
      {
        return _RootNode;
      }
      set
      {
        _RootNode = value;
      }
    }

    #region protected funcs
    /// <summary>
    /// Sets a AuditData.DatastoreItems.BaseItem by AuditData.DatastoreItems.BaseItem.Key, must be of type T
    /// </summary>
    /// <param name="poItemKey"></param>
    /// <param name="poDS"></param>
    /// <param name="bAddNodeReference"></param>
    protected void SetItemReferenceHandler<T>(Guid poItemKey, Handler.Datastore poDS, bool bAddNodeReference = true) where T : BaseItem
    {
        // Looks up the item by key in the datastore and attaches it only if it is of type T. If
        // requested, it also registers this node on the item through AddNodeReference. An unknown
        // key (a null handler) or a wrong type throws SetItemRefException and leaves
        // ItemRefHandler unchanged. Example: T set to IfItem with the key of a ParagraphItem
        // throws the type error. When it throws, the leave trace is not written.
        Logging.TraceEnterMethods();
        
        ItemRefHandler itemRef = poDS.CreateItemRefHandlerByKey(poItemKey);
        if (itemRef != null)
        {
            if (itemRef.Reference.Value is T) {
                this.ItemRefHandler = itemRef;
                // With bAddNodeReference set to false, the node points to the item but the item is
                // not told about this node.
                if (bAddNodeReference == true) {
                    itemRef.Reference.Value.AddNodeReference(this, false);
                }
            }
            else {
              throw new SetItemRefException("setItemReferenceHandler => ItemRefHandler NICHT vom Typ " + typeof(T).ToString() + "'");
            }
        }
        else
        {
          throw new SetItemRefException("setItemReferenceHandler => Item-Key '" + poItemKey.ToString() + "' nicht im DataStore gefunden");
        }

    Logging.TraceLeaveMethods();
  }

#endregion protected funcs

    /// <summary>
    /// Liefert 'real' Parent-Item -> Marker + IF werden übersprungen (implicit: are Contents)
    /// </summary>
    /// <returns></returns>
    protected BaseNode GetRealTreeParentNode()
    {
      // The comparisons test the exact runtime type, so subclasses of these four types are not
      // skipped. A node of a skipped type must have a parent, because ParentNode is dereferenced
      // without a check. Example: an IfNode inside an ElseNode inside a ParagraphNode resolves to
      // the ParagraphNode.
      if (GetType() == typeof(StructurePositionMarkerNode) ||
          GetType() == typeof(AdaptionParagraphNode) ||
          GetType() == typeof(IfNode) ||
          GetType() == typeof(ElseNode))
      {
        return ParentNode.GetRealTreeParentNode();
      }
      else
        return this;
    }

    /// <summary>
    /// Returns this node if it is a T, otherwise the nearest ancestor of type T, or null once the
    /// top is passed without a match.
    /// </summary>
    public T GetParentByType<T>() where T : BaseNode
    {
      if (this is T)
        return (T)this;
      else
      {
        if (ParentNode == null)
          return null;
        else
          return ParentNode.GetParentByType<T>();
      }
    }

    #region public funcs

    /// <summary>
    /// Explicit values keep each member's number fixed when values are stored as numbers.
    /// </summary>
    [Serializable()]
    public enum MatrixHighlightTypes
    {
      None = 0,
      BoldNormal = 1,
      ItalicNormal = 2,
      UnderlineNormal = 3
    }

    /// <summary>
    /// Depth-first pre-order search of this node and its subtree, returning the first node whose
    /// Key matches. loResult is never reassigned, so the method returns null when nothing matches.
    /// </summary>
    public BaseNode FindNodeByKey(Guid poNodeKey)
    {
      BaseNode loResult = null;
      loResult = null;
      if (Key.Equals(poNodeKey))
      {
        return this;
      }
      else
      {
        if (this is BaseBranchNode)
        {
          foreach (BaseNode loNode in ((BaseBranchNode)this).Nodes)
          {
            BaseNode loRes = loNode.FindNodeByKey(poNodeKey);
            if (loRes != null)
              return loRes;
          }
        }
      }
      return loResult;
    }

    /// <summary>
    /// Works like GetParentByType but takes a runtime Type and skips the start node itself, so only
    /// proper ancestors can match. IsAssignableFrom accepts subclasses. Example:
    /// FindParentTypeNode(typeof(BaseBranchNode)) called on a branch returns its parent branch, not
    /// the branch itself.
    /// </summary>
    private BaseNode findParentTypeNodeRec(BaseNode poStartNode, Type poADNodeType)
    {
      if (poStartNode.Equals(this) == false)
      {
        if (poADNodeType.IsAssignableFrom(this.GetType()))
        {
          return this;
        }
        else
        {
          if (this.ParentNode != null)
            return this.ParentNode.findParentTypeNodeRec(poStartNode, poADNodeType);
          else
            return null;
        }
      }
      else
      {
        if (this.ParentNode != null)
          return this.ParentNode.findParentTypeNodeRec(poStartNode, poADNodeType);
        else
          return null;
      }
    }

    public BaseNode FindParentTypeNode(Type poADNodeType)
    {
      return findParentTypeNodeRec(this, poADNodeType);
    }

    /// <summary>
    /// Replaces the parent link with a new handler holding the parent's key and reference. Only
    /// this node's side is changed, and adding the node to the parent's Nodes is left to the
    /// caller, as MoveNode does.
    /// </summary>
    internal void SetParentNodeRrefHandler(BaseBranchNode poParentNode)
    {
      Logging.TraceEnterMethods();

      _ParentNodeRefHandler = new ParentNodeRefHandler();
      _ParentNodeRefHandler.Reference = new KeyValuePair<Guid, BaseBranchNode>(poParentNode.Key, poParentNode);

      Logging.TraceLeaveMethods();
    }

    internal void RemoveItemRefHandler()
    {
      Logging.TraceEnterMethods();

      _ItemRefHandler = null;

      Logging.TraceLeaveMethods();
    }

    /// <summary>
    /// Clears children before this node. For each node it nulls GUITag, sets the shared handler's
    /// reference to the default pair (Guid.Empty and null), then drops the handler. Blanking the
    /// reference first means any other holder of the same handler object also sees an empty key.
    /// Every node in the subtree must have a non-null handler.
    /// </summary>
    public void ClearItemRefHandlerRec()
    {
      if (this is BaseBranchNode)
      {
        foreach (BaseNode loNode in ((BaseBranchNode)this).Nodes)
        {
          loNode.ClearItemRefHandlerRec();
        }
      }

      this.GUITag = null;
      this._ItemRefHandler.Reference = new KeyValuePair<Guid, BaseItem>();
      this.RemoveItemRefHandler();
    }

    /// <summary>
    /// The order of steps matters. The node is first removed from its old parent by key, then
    /// relinked to the new parent, then inserted at piNewIndex, so the index applies to the new
    /// parent's collection as it stands after the removal. The whole tree then recomputes its
    /// orders. ParentNode and RootNode must both be set.
    /// </summary>
    public void MoveNode(BaseBranchNode poNewParent, int piNewIndex)
    {
      Logging.TraceEnterMethods();

      this.ParentNode.RemoveFromNodesCollection(this.Key);
      this.SetParentNodeRrefHandler(poNewParent);
      poNewParent.AddToNodesCollection(this, piNewIndex);

      RootNode.Tree.RecalcOrders();

      Logging.TraceLeaveMethods();
    }

    /// <summary>
    /// Follows the last child down repeatedly, giving the deepest last descendant, which is the
    /// last node in pre-order. A leaf or an empty branch returns itself. Example: a branch whose
    /// last child is a branch ending in a paragraph P returns P.
    /// </summary>
    private BaseNode getLastNodeFromBranch(BaseNode poADNode)
    {
      if (poADNode is BaseBranchNode)
      {
        if (((BaseBranchNode)poADNode).Nodes.Count > 0)
          return getLastNodeFromBranch(((BaseBranchNode)poADNode).Nodes.Last());
        else
          return poADNode;
      }
      else
        return poADNode;
    }
    #endregion public funcs

    #region public properties
    [XmlIgnore]
    public object GUITag
    {
      get { return _GUITag; }
      set { _GUITag = value; }
    }

    [XmlIgnore]
    public double FlatTreeOrder
    {
      get { return _FlatTreeOrder; }
      set { _FlatTreeOrder = value; }
    }

    /// <summary>
    /// Swaps the referenced item inside the existing handler, keeping the handler object. This
    /// works only when an item is already linked and throws otherwise. The new item's own node
    /// references are not updated here.
    /// </summary>
    public void RelinkItem(BaseItem poItem)
    {
      if (HasItemRef == true)
        this.ItemRefHandler.Reference = new KeyValuePair<Guid, BaseItem>(poItem.Key, poItem);
      else
        throw new Exception("Node enthält kein Item für Relink");
    }

    public BaseItem Item
    {
      get
      {
        // Returns null when there is no handler or its key is Guid.Empty, even if a value object
        // is present.
        if (HasItemRef == true)
          return ItemRefHandler.Reference.Value;
        else
          return null;
      }
    }

    public Guid ItemKey
    {
      get
      {
        if (HasItemRef == true)
          return ItemRefHandler.Reference.Key;
        else
          return Guid.Empty;
      }
    }

    public BaseBranchNode ParentNode
    {
      get
      {
        // Returns null when either the handler or its referenced parent value is missing.
        if (this.ParentNodeRefHandler != null)
        {
          if (this.ParentNodeRefHandler.Reference.Value != null)
            return this.ParentNodeRefHandler.Reference.Value;
        }
        return null;
      }
    }

    public Guid ParentNodeKey
    {
      get
      {
        // Returns Guid.Empty when the parent value is null, even if the handler still holds a key.
        if (this.ParentNodeRefHandler != null)
        {
          if (this.ParentNodeRefHandler.Reference.Value != null)
            return this.ParentNodeRefHandler.Reference.Key;
        }
        return Guid.Empty;
      }
    }

    public Guid Key
    {
      get
      {
        return _Key;
      }
      set
      {
        _Key = value;
      }
    }

    public bool HasItemRef
    {
      get
      {
        // Relies only on the key. A handler with a key but a null value counts as linked, and Item
        // then returns that null value.
        if (ItemRefHandler != null)
          return !(ItemRefHandler.Reference.Key == Guid.Empty);
        else
          return false;
      }
    }

    /// <summary>
    /// Unlike ParentNodeRefHandler, this property carries no XmlIgnore, so XmlSerializer writes the
    /// item link and leaves out the parent link.
    /// </summary>
    public ItemRefHandler ItemRefHandler
    {
      get { return _ItemRefHandler; }
      set { _ItemRefHandler = value; }
    }

    [XmlIgnore]
    public ParentNodeRefHandler ParentNodeRefHandler
    {
      get { return _ParentNodeRefHandler; }
      set { _ParentNodeRefHandler = value; }
    }

    #endregion public properties

    /// <summary>
    /// Each node type decides which child node types may be appended below it.
    /// </summary>
    public abstract bool AppendAllowed(Type poNodeType);

    /// <summary>
    /// Lists the nodes that use an item. Every node referencing poADItem, except poSourceNode,
    /// becomes a jump point showing the item's name and display value. The target tree comes from
    /// the root of the node's parent. A reference inside a parameter tree is followed to the
    /// function item that owns that tree, so chains of functions using a value nest level by level.
    /// An unknown root type throws. Each referencing node must have a parent.
    /// </summary>
    private void addDependenciesChildsRec(BaseNode poSourceNode, Handler.JumpPoints.BaseJumpPoint poParent, BaseItem poADItem)
    {
      foreach (BaseNode loTNode in poADItem.NodesRefHandler.References.Values)
      {
        if (poSourceNode.Equals(loTNode) == false)
        {
          string lsCurrentValue = "";
          // Only function, variable and If items supply a display value. All other items show an
          // empty string.
          if (loTNode is BaseClassFunctionNode)
          {
            lsCurrentValue = ((BaseClassFunctionItem)loTNode.Item).ValueDisplayString(loTNode);
          }
          else if (loTNode is BaseClassVariableNode)
          {
            lsCurrentValue = ((BaseClassVariableItem)loTNode.Item).ValueDisplayString(loTNode);
          }
          else if (loTNode is IfNode)
          {
            lsCurrentValue = ((IfItem)loTNode.Item).ValueDisplayString(loTNode);
          }
          
          //StartenNode-Typen unterschiedlich behandeln
          if (loTNode.ParentNode.RootNode is DocumentTreeRootNode)
          {
            Handler.JumpPoints.TreeJumpPoint loNewParentJmp = new Handler.JumpPoints.TreeJumpPoint(poParent, loTNode.Item.Name, lsCurrentValue, loTNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.DocumentTree, loTNode.FlatTreeOrder);
            poParent.Childs.Add(loNewParentJmp);
          }
          else if (loTNode.ParentNode.RootNode is DialogTreeRootNode)
          {
            Handler.JumpPoints.TreeJumpPoint loNewParentJmp = new Handler.JumpPoints.TreeJumpPoint(poParent, loTNode.Item.Name, lsCurrentValue, loTNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.DialogTree, loTNode.FlatTreeOrder);
            poParent.Childs.Add(loNewParentJmp);
          }
          else if ((loTNode.ParentNode.RootNode is ClassTreeRootNode))
          {
            Handler.JumpPoints.TreeJumpPoint loNewParentJmp = new Handler.JumpPoints.TreeJumpPoint(poParent, loTNode.Item.Name, lsCurrentValue, loTNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.ClassTree, loTNode.FlatTreeOrder);
            poParent.Childs.Add(loNewParentJmp);
          }
          else if ((loTNode.ParentNode.RootNode is ParameterTreeRootNode))
          {
            // A parameter tree's TreeHolder is the function item that owns those parameters.
            BaseClassFunctionItem loPNode = (BaseClassFunctionItem)loTNode.ParentNode.RootNode.Tree.TreeHolder;
            if (loPNode is IfItem)
            {
              // An owning If item adds no level of its own. Its users are added directly under the
              // same poParent, with the source node unchanged.
              addDependenciesChildsRec(poSourceNode, poParent, loPNode);
            }
            else if (loPNode != null)
            {
              BaseClassElementNode lPN = this.GetItemsClassNode(loPNode);
              Handler.JumpPoints.TreeJumpPoint loNewParentJmp = new Handler.JumpPoints.TreeJumpPoint(poParent, loPNode.Name, loPNode.ValueDisplayString(lPN), lPN, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.ClassTree, lPN.FlatTreeOrder);
              poParent.Childs.Add(loNewParentJmp);
              // The function's class node becomes the new source and the new jump point the new
              // parent, so users of that function appear below it and the class node itself is
              // skipped at that level.
              addDependenciesChildsRec(this.GetItemsClassNode(loPNode), loNewParentJmp, loPNode);
            }
          }
          else
            throw new Exception("root unbekannt!");
        }
      }
    }

    /// <summary>
    /// Lists what a function depends on by walking only the top level of its parameter tree. A
    /// variable parameter becomes a leaf jump point at its class-tree node, and a function
    /// parameter becomes a jump point whose own parameters are listed below it. Example: f(a, g(b))
    /// yields a and g, with b under g. Items that are not functions add nothing.
    /// </summary>
    private void addDependenciesParentsRec(BaseNode poSourceNode, Handler.JumpPoints.BaseJumpPoint poParent, BaseItem poADItem)
    {
      if (poADItem is BaseClassFunctionItem)
      {
        BaseClassFunctionItem loItem = (BaseClassFunctionItem)poADItem;
        if (loItem.ParameterTreeHandler != null)
          foreach (BaseNode loPNode in loItem.ParameterTreeHandler.RootNode.Nodes)
          {
            if (loPNode is BaseClassVariableNode)
            {
              BaseClassVariableItem loPVarItem = (BaseClassVariableItem)loPNode.Item;

              string lsCurrentValue = loPVarItem.ValueDisplayString(loPNode);
              BaseNode loPCNode = this.GetItemsClassNode(loPVarItem);

              Handler.JumpPoints.TreeJumpPoint loNewParentJmp = new Handler.JumpPoints.TreeJumpPoint(poParent, loPVarItem.Name, lsCurrentValue, loPCNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.ClassTree, loPCNode.FlatTreeOrder);
              poParent.Childs.Add(loNewParentJmp);
            }
            else if (loPNode is BaseClassFunctionNode)
            {
              BaseClassFunctionItem loPFuncItem = (BaseClassFunctionItem)loPNode.Item;

              string lsCurrentValue = loPFuncItem.ValueDisplayString(loPNode);
              BaseNode loPCNode = this.GetItemsClassNode(loPFuncItem);
              Handler.JumpPoints.TreeJumpPoint loNewParentJmp = new Handler.JumpPoints.TreeJumpPoint(poParent, loPFuncItem.Name, lsCurrentValue, loPCNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.ClassTree, loPCNode.FlatTreeOrder);
              poParent.Childs.Add(loNewParentJmp);
              addDependenciesParentsRec(this.GetItemsClassNode(loPFuncItem), loNewParentJmp, loPFuncItem);
            }
          }
      }
    }

    /// <summary>
    /// Collects the external references of poCurrentNode's item as jump points, targeting the tree
    /// that holds the node. For parameter-tree nodes the target is the item's declaration node
    /// instead. A jump point is added only if poParent does not already hold a child with the same
    /// ADNodeKey. Branch children and function parameters are then visited recursively, and every
    /// visited node must have an item.
    /// </summary>
    private void addDependenciesBranchExternalReferencesRec(BaseNode poSourceNode, Handler.JumpPoints.GroupJumpPoint poParent, BaseNode poCurrentNode)
    {
      if (poCurrentNode.Item.HasExternalReferences() == true)
      {
        foreach (UserReference loUrefTElem in poCurrentNode.Item.ExternalReferences.References)
        {
          string lsCurrentValue = loUrefTElem.ReferenceString;

          //StartenNode-Typen unterschiedlich behandeln
          if (poCurrentNode.ParentNode.RootNode is DocumentTreeRootNode)
          {
            Handler.JumpPoints.ExternalReferenceJumpPoint loRefJmp = new Handler.JumpPoints.ExternalReferenceJumpPoint(poParent, poCurrentNode.Item.Name, lsCurrentValue, poCurrentNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.DocumentTree, loUrefTElem, poCurrentNode.FlatTreeOrder);

            //Wenn der Pfad bereits in der Childs-List vorhanden ist
            if (poParent.ChildNodeKeyExists(loRefJmp.ADNodeKey) == false)
              poParent.Childs.Add(loRefJmp);
          }
          else if (poCurrentNode.ParentNode.RootNode is DialogTreeRootNode)
          {
            Handler.JumpPoints.ExternalReferenceJumpPoint loRefJmp = new Handler.JumpPoints.ExternalReferenceJumpPoint(poParent, poCurrentNode.Item.Name, lsCurrentValue, poCurrentNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.DialogTree, loUrefTElem, poCurrentNode.FlatTreeOrder);
            //Wenn der Pfad bereits in der Childs-List vorhanden ist
            if (poParent.ChildNodeKeyExists(loRefJmp.ADNodeKey) == false)
              poParent.Childs.Add(loRefJmp);
          }
          else if ((poCurrentNode.ParentNode.RootNode is ClassTreeRootNode))
          {
            Handler.JumpPoints.ExternalReferenceJumpPoint loRefJmp = new Handler.JumpPoints.ExternalReferenceJumpPoint(poParent, poCurrentNode.Item.Name, lsCurrentValue, poCurrentNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.ClassTree, loUrefTElem, poCurrentNode.FlatTreeOrder);
            //Wenn der Pfad bereits in der Childs-List vorhanden ist
            if (poParent.ChildNodeKeyExists(loRefJmp.ADNodeKey) == false)
              poParent.Childs.Add(loRefJmp);
          }
          else if ((poCurrentNode.ParentNode.RootNode is ParameterTreeRootNode))
          {
            Handler.JumpPoints.ExternalReferenceJumpPoint loRefJmp = new Handler.JumpPoints.ExternalReferenceJumpPoint(poParent, poCurrentNode.Item.Name, lsCurrentValue, poCurrentNode.Item.DeclarationNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.ClassTree, loUrefTElem, poCurrentNode.FlatTreeOrder);
            //Wenn der Pfad bereits in der Childs-List vorhanden ist
            if (poParent.ChildNodeKeyExists(loRefJmp.ADNodeKey) == false)
              poParent.Childs.Add(loRefJmp);
          }
          else
            throw new Exception("root unbekannt!");
        }
      }

      //Branches
      if (poCurrentNode is BaseBranchNode)
      {
        BaseBranchNode loADNodeAsBranch = (BaseBranchNode)poCurrentNode;
        // loGroupJmp is poParent, so results from all depths land in one flat group.
        Handler.JumpPoints.GroupJumpPoint loGroupJmp = poParent;

        //ClassFunctions
        if (loADNodeAsBranch.Item is BaseClassFunctionItem)
        {
          BaseClassFunctionItem loItem = (BaseClassFunctionItem)loADNodeAsBranch.Item;
          if (loItem.ParameterTreeHandler != null)
          {
            foreach (BaseNode loPNode in loItem.ParameterTreeHandler.RootNode.Nodes)
            {
              this.addDependenciesBranchExternalReferencesRec(poSourceNode, poParent, loPNode);
            }
          }
        }

        foreach (BaseNode loNode in loADNodeAsBranch.Nodes)
        {
          this.addDependenciesBranchExternalReferencesRec(poSourceNode, loGroupJmp, loNode);
        }
      }
      //ClassFunctions
      else if (poCurrentNode is BaseClassFunctionNode)
      {
        BaseClassFunctionItem loItem = (BaseClassFunctionItem)poCurrentNode.Item;
        if (loItem.ParameterTreeHandler != null)
        {
          foreach (BaseNode loPNode in loItem.ParameterTreeHandler.RootNode.Nodes)
          {
            this.addDependenciesBranchExternalReferencesRec(poSourceNode, poParent, loPNode);
          }
        }
      }
    }

    /// <summary>
    /// Returns the first node referencing the item whose parent belongs to a class tree, and throws
    /// when there is none. Callers therefore depend on every class element having a class-tree
    /// node.
    /// </summary>
    private BaseClassElementNode GetItemsClassNode(BaseClassElementItem poADItem)
    {
      BaseClassElementNode loResult = null;
      loResult = null;
      foreach (BaseNode loTNode in poADItem.NodesRefHandler.References.Values)
      {
        if (loTNode.ParentNode.RootNode is ClassTreeRootNode)
        {
          loResult = (BaseClassElementNode)loTNode;
          break;
        }
      }

      if (loResult == null)
        throw new Exception("Keine Class-Referenz gefunden!");

      return loResult;
    }

    public Handler.JumpPoints.BaseJumpPoint GetDependency2JumpPoints(BaseNode poSourceNode, int piUserLevel)
    {
      // Defaults to the item's Text and switches to the formatted value for class elements.
      string lsCurrentValue = poSourceNode.Item.Text;
      if (poSourceNode.Item is BaseClassElementItem)
      {
        lsCurrentValue = ((BaseClassElementItem)poSourceNode.Item).ValueDisplayString(poSourceNode);
      }


      Handler.JumpPoints.TreeJumpPoint loViewRoot = null;
      //StartenNode-Typen unterschiedlich behandeln
      if (poSourceNode.RootNode is ClassTreeRootNode)
      {
        loViewRoot = new Handler.JumpPoints.TreeJumpPoint(null, poSourceNode.Item.Name, lsCurrentValue, poSourceNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.ClassTree, poSourceNode.FlatTreeOrder);
      }
      else if (poSourceNode.RootNode is DocumentTreeRootNode)
      {
        loViewRoot = new Handler.JumpPoints.TreeJumpPoint(null, poSourceNode.Item.Name, lsCurrentValue, poSourceNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.DocumentTree, poSourceNode.FlatTreeOrder);
      }
      else if (poSourceNode.RootNode is DialogTreeRootNode)
      {
        loViewRoot = new Handler.JumpPoints.TreeJumpPoint(null, poSourceNode.Item.Name, lsCurrentValue, poSourceNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.DialogTree, poSourceNode.FlatTreeOrder);
      }
      else if (poSourceNode.RootNode is ParameterTreeRootNode)
      {
        loViewRoot = new Handler.JumpPoints.TreeJumpPoint(null, poSourceNode.Item.Name, lsCurrentValue, poSourceNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.ClassTree, poSourceNode.FlatTreeOrder);
      }

      // Returns the root's existing group of the given type or creates it. Reuse matters because a
      // screen can add predecessors twice, once for its marker link and once for its chapter link.
      Handler.JumpPoints.GroupJumpPoint getOrCreateGroup(Handler.JumpPoints.GroupJumpPoint.GroupTypes peType, string psName)
      {
        Handler.JumpPoints.GroupJumpPoint res = loViewRoot.Childs.OfType<Handler.JumpPoints.GroupJumpPoint>().FirstOrDefault(i => i.GroupType == peType);
        if (res != null)
          return res;
        else
        {
          Handler.JumpPoints.GroupJumpPoint result = new Handler.JumpPoints.GroupJumpPoint(loViewRoot, psName, "", peType);
          loViewRoot.Childs.Add(result);
          return result;
        }
      }

      // The non-short-circuit | gives the same result as || here. If and function nodes get
      // predecessors, while variable and function nodes get successors, so function nodes get both
      // groups.
      if ((poSourceNode is IfNode | poSourceNode is BaseClassFunctionNode))
      {
        Handler.JumpPoints.GroupJumpPoint loDpParent = getOrCreateGroup(Handler.JumpPoints.GroupJumpPoint.GroupTypes.DependecyParents, "Vorgänger");

        this.addDependenciesParentsRec(poSourceNode, loDpParent, poSourceNode.Item);
        // Sorts by OrderIndex, then drops the group if nothing was found, so empty groups never
        // reach the caller.
        loDpParent.Childs = loDpParent.Childs.OrderBy(x => x.OrderIndex).ToList();
        if (loDpParent.Childs.Count == 0)
          loViewRoot.Childs.Remove(loDpParent);
      }

      if (poSourceNode is BaseClassVariableNode | poSourceNode is BaseClassFunctionNode)
      {
        Handler.JumpPoints.GroupJumpPoint loDpChilds = getOrCreateGroup(Handler.JumpPoints.GroupJumpPoint.GroupTypes.DependencyChilds, "Nachfolger");

        this.addDependenciesChildsRec(poSourceNode, loDpChilds, poSourceNode.Item);
        loDpChilds.Childs = loDpChilds.Childs.OrderBy(x => x.OrderIndex).ToList();
        if (loDpChilds.Childs.Count == 0)
          loViewRoot.Childs.Remove(loDpChilds);
      }

      if (poSourceNode is ScreenNode)
      {
        ScreenItem loScrItem = (ScreenItem)(poSourceNode.Item);

        // A screen linked to a position marker lists that marker as a predecessor in the document
        // tree. The lookup matches the marker's declaration node key against PositionLinkKey.
        if (loScrItem.PositionLinkKey != Guid.Empty)
        {
          //Zeige Marker an wo dieser Screen steht
          StructurePositionMarkerItem liMarker = (from m in poSourceNode.RootNode.Tree.GetDatastoreHandler().GetItems<StructurePositionMarkerItem>()
                                                  where m.DeclarationNode != null && m.DeclarationNode.Key == loScrItem.PositionLinkKey
                                                  select m).FirstOrDefault();


          if (liMarker != null)
          {
            StructurePositionMarkerNode loSMNode = (StructurePositionMarkerNode)liMarker.DeclarationNode;

            Handler.JumpPoints.GroupJumpPoint loDpParent = getOrCreateGroup(Handler.JumpPoints.GroupJumpPoint.GroupTypes.DependecyParents, "Vorgänger");

            Handler.JumpPoints.TreeJumpPoint loNewParentJmp = new Handler.JumpPoints.TreeJumpPoint(loDpParent, liMarker.Name, "", loSMNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.DocumentTree, loSMNode.FlatTreeOrder);
            loDpParent.Childs.Add(loNewParentJmp);
          }
          else
          {
            // When the linked marker is missing, only a predecessor group that is still empty is
            // removed, so entries already added stay.
            Handler.JumpPoints.GroupJumpPoint group = loViewRoot.Childs.OfType<Handler.JumpPoints.GroupJumpPoint>().FirstOrDefault(g => g.GroupType == Handler.JumpPoints.GroupJumpPoint.GroupTypes.DependecyParents && g.Childs.Count == 0);
            if (group != null)
              loViewRoot.Childs.Remove(group);
          }
        }

        // The chapter link works like the marker link, matching the chapter's declaration node key
        // against ChapterLinkKey.
        if (loScrItem.ChapterLinkKey != Guid.Empty)
        {
          //Zeige Marker an wo dieser Screen steht
          ChapterItem liChapter = (from m in poSourceNode.RootNode.Tree.GetDatastoreHandler().GetItems<ChapterItem>()
                                   where m.DeclarationNode != null && m.DeclarationNode.Key == loScrItem.ChapterLinkKey
                                   select m).FirstOrDefault();

          if (liChapter != null)
          {
            ChapterNode loSMNode = (ChapterNode)liChapter.DeclarationNode;

            Handler.JumpPoints.GroupJumpPoint loDpParent = getOrCreateGroup(Handler.JumpPoints.GroupJumpPoint.GroupTypes.DependecyParents, "Vorgänger");

            Handler.JumpPoints.TreeJumpPoint loNewParentJmp = new Handler.JumpPoints.TreeJumpPoint(loDpParent, liChapter.Name, "", loSMNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.DocumentTree, loSMNode.FlatTreeOrder);
            loDpParent.Childs.Add(loNewParentJmp);
          }
          else
          {
            Handler.JumpPoints.GroupJumpPoint group = loViewRoot.Childs.OfType<Handler.JumpPoints.GroupJumpPoint>().FirstOrDefault(g => g.GroupType == Handler.JumpPoints.GroupJumpPoint.GroupTypes.DependecyParents && g.Childs.Count == 0);
            if (group != null)
              loViewRoot.Childs.Remove(group);
          }
        }

        // Successors for a screen are taken only from the item of its first class variable child.
        // The others add nothing here.
        List<BaseClassVariableNode> loADNode = ((ScreenNode)poSourceNode).GetChildNodesByType<BaseClassVariableNode>();

        if (loADNode != null && loADNode.Count > 0)
        {
          Handler.JumpPoints.GroupJumpPoint loDpChilds = getOrCreateGroup(Handler.JumpPoints.GroupJumpPoint.GroupTypes.DependencyChilds, "Nachfolger");

          this.addDependenciesChildsRec(poSourceNode, loDpChilds, loADNode[0].Item);
          loDpChilds.Childs = loDpChilds.Childs.OrderBy(x => x.OrderIndex).ToList();
          if (loDpChilds.Childs.Count == 0)
            loViewRoot.Childs.Remove(loDpChilds);
        }
      }

      if (poSourceNode is StructurePositionMarkerNode)
      {
        // The node's own Key is compared with the screens' PositionLinkKey, the same node-key
        // convention the screen branch uses.
        Guid loMarkerKey = poSourceNode.Key;
        List<ScreenItem> liScreen = (from si in poSourceNode.RootNode.Tree.GetDatastoreHandler().GetItems<ScreenItem>()
                                     where si.PositionLinkKey == loMarkerKey
                                     select si).ToList();
        if (liScreen.Count > 0)
        {
          Handler.JumpPoints.GroupJumpPoint loDpChilds = getOrCreateGroup(Handler.JumpPoints.GroupJumpPoint.GroupTypes.DependencyChilds, "Nachfolger");

          foreach (ScreenItem loScreen in liScreen)
          {
            ScreenNode loSMNode = loScreen.DeclarationNode;

            // Screens are shown as dialog tree targets.
            Handler.JumpPoints.TreeJumpPoint loNewParentJmp = new Handler.JumpPoints.TreeJumpPoint(loDpChilds, loScreen.Name, "", loSMNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.DialogTree, loSMNode.FlatTreeOrder);
            loDpChilds.Childs.Add(loNewParentJmp);
          }
          loDpChilds.Childs = loDpChilds.Childs.OrderBy(x => x.OrderIndex).ToList();
        }
      }

      if (poSourceNode is ChapterNode)
      {
        Guid loChapterKey = poSourceNode.Key;
        // Screens linked to this chapter by ChapterLinkKey become successors, in the same way as
        // for markers.
        List<ScreenItem> liScreen = (from si in poSourceNode.RootNode.Tree.GetDatastoreHandler().GetItems<ScreenItem>()
                                     where si.ChapterLinkKey == loChapterKey
                                     select si).ToList();
        if (liScreen.Count > 0)
        {
          Handler.JumpPoints.GroupJumpPoint loDpChilds = getOrCreateGroup(Handler.JumpPoints.GroupJumpPoint.GroupTypes.DependencyChilds, "Nachfolger");

          foreach (ScreenItem loScreen in liScreen)
          {
            ScreenNode loSMNode = loScreen.DeclarationNode;

            Handler.JumpPoints.TreeJumpPoint loNewParentJmp = new Handler.JumpPoints.TreeJumpPoint(loDpChilds, loScreen.Name, "", loSMNode, Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.DialogTree, loSMNode.FlatTreeOrder);
            loDpChilds.Childs.Add(loNewParentJmp);
          }
          loDpChilds.Childs = loDpChilds.Childs.OrderBy(x => x.OrderIndex).ToList();
        }
      }

      // The returned root may have no children when no predecessors or successors were found.
      return loViewRoot;
    }
  }
}
