/*
 * Checks the class, document and dialog trees for naming, structure and declaration problems,
 * compiles their contents into a new expression evaluator, and reports everything it finds as a
 * tree of jump points. Compile drives the run: it fills a fresh Evaluator from the three tree
 * roots, collects the check lists, compiles, and adopts the new evaluator as RunningEvaluator only
 * when compilation has no errors and no duplicate names. BuidCompilerResultJumpPoints turns the
 * check lists and compiler diagnostics into an error group and a warning group, building each
 * entry with AddItemJumpPoint or AddMessageJumpPoint. The static CallMethodItem, CallVariableItem
 * and CanItemInvoke then run datastore items against the evaluator last adopted on the calling
 * thread.
 */
using ValbeTo;
using AuditData.Handler;
using ExpressionEvaluator;
using NLog;
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Linq;

namespace AuditData
{
  /// <summary>
  /// RunningEvaluator is marked ThreadStatic, so each thread holds its own value. A thread that
  /// never ran a successful Compile sees null, and CanItemInvoke and IsCompiled return false on it.
  /// </summary>
  public sealed class AssemblyBuilder
  {
    /// <summary>
    /// Contains the current active Expression Evaluator with compiled lastest assembly
    /// </summary>
    [ThreadStatic]
    static public Evaluator RunningEvaluator = null;

    /// <summary>
    /// Clears all internal data references. For instance for destroyin Assembly File
    /// </summary>
    public void ClearAll()
    {
      Logging.TraceEnterMethods();
      // Drops only this thread's reference. Unlike Compile when it replaces an evaluator, it does
      // not call Clear on the old one.
      RunningEvaluator = null;
      Logging.TraceLeaveMethods();
    }

    static private NLog.Logger moLogger = NLog.LogManager.GetCurrentClassLogger();

    /// <summary>
    /// Builds the report tree: a root group holding an error group and a warning group. The tree
    /// checks are added as errors in a fixed order: duplicate names, structure, declarations, empty
    /// chart titles, then duplicate charts. After them each compiler diagnostic goes to the group
    /// chosen by its IsWarning flag. A diagnostic whose generated source line maps to a datastore
    /// item becomes a jump to that item; any other diagnostic is listed as text only.
    /// </summary>
    private Handler.JumpPoints.GroupJumpPoint BuidCompilerResultJumpPoints(Datastore poDatastore, List<TreeNodes.BaseNode> poDuplicateChartNamesList, List<TreeNodes.BaseNode> poEmptyChartNamesList, List<TreeNodes.BaseNode> poDuplicateNamesList, List<TreeNodes.BaseNode> poStructureErrorList, List<Tuple<TreeNodes.BaseNode, string>> poDeclarationErrors, System.CodeDom.Compiler.CompilerResults poResult, Evaluator poExprEval)
    {
      string sCaption = "Compiler " ;

      Handler.JumpPoints.GroupJumpPoint ErrorRootJumpPoint;
      Handler.JumpPoints.GroupJumpPoint ErrorGroupJumpPoint;
      Handler.JumpPoints.GroupJumpPoint WarningGroupJumpPoint;

      // The current time is stored as the root's second text, so reports from repeated runs can be
      // told apart.
      ErrorRootJumpPoint = new Handler.JumpPoints.GroupJumpPoint(null, sCaption, DateTime.Now.ToString(), Handler.JumpPoints.GroupJumpPoint.GroupTypes.ErrorRootGroup);
      
      ErrorGroupJumpPoint = new Handler.JumpPoints.GroupJumpPoint(ErrorRootJumpPoint, "Fehler", "", Handler.JumpPoints.GroupJumpPoint.GroupTypes.ErrorMessagesGroup);
      ErrorRootJumpPoint.Childs.Add(ErrorGroupJumpPoint);

      WarningGroupJumpPoint = new Handler.JumpPoints.GroupJumpPoint(ErrorRootJumpPoint, "Warnungen", "", Handler.JumpPoints.GroupJumpPoint.GroupTypes.WarningMessagesGroup);
      ErrorRootJumpPoint.Childs.Add(WarningGroupJumpPoint);

      foreach (TreeNodes.BaseNode oNode in poDuplicateNamesList)
      {
        AddItemJumpPoint(ErrorGroupJumpPoint, oNode.Item, "Doppelter Name in der Datengruppe");
      }

      foreach (TreeNodes.BaseNode oNode in poStructureErrorList)
      {
        AddItemJumpPoint(ErrorGroupJumpPoint, oNode.Item, "Strukturfehler: Element ist an dieser Stelle im Baum nicht erlaubt!");
      }

      // Declaration errors carry their own message in Item2, while every other list gets a fixed
      // message.
      foreach (Tuple<TreeNodes.BaseNode,string> oNode in poDeclarationErrors)
      {
        AddItemJumpPoint(ErrorGroupJumpPoint, oNode.Item1.Item, oNode.Item2);
      }

      foreach (TreeNodes.BaseNode oNode in poEmptyChartNamesList)
      {
        AddItemJumpPoint(ErrorGroupJumpPoint, oNode.Item, "Diagramme ohne Titel sind nicht erlaubt!");
      }

      foreach (TreeNodes.BaseNode oNode in poDuplicateChartNamesList)
      {
        AddItemJumpPoint(ErrorGroupJumpPoint, oNode.Item, "Diagramme mit gleichem Titel und Name sind nicht erlaubt!");
      }

      foreach (CompilerError oCError in poResult.Errors)
      {
        // The evaluator maps a line of the generated source back to the external reference
        // registered for it. A non-empty reference must be a GUID string, because Guid.Parse
        // throws on anything else.
        string sExRef = poExprEval.GetExternalRefForLineNumber(oCError.Line);

        if (!string.IsNullOrEmpty(sExRef))
        {
          Guid oGuid = Guid.Parse(sExRef);
          // The GUID is the datastore key of the item that produced the line. If no item has that
          // key any more, the diagnostic falls back to a text-only entry.
          DatastoreItems.BaseItem oItem = poDatastore.GetItemByKey(oGuid);
          if (oItem != null)
          {
            if (oCError.IsWarning)
            {
              AddItemJumpPoint(WarningGroupJumpPoint, oItem, oCError.ErrorText);
            }
            else
            {
              AddItemJumpPoint(ErrorGroupJumpPoint, oItem, oCError.ErrorText);
            }
          }
          else
          {
            if (oCError.IsWarning)
            {
              AddMessageJumpPoint(WarningGroupJumpPoint, oCError.ErrorText); 
            }
            else
            {
              AddMessageJumpPoint(ErrorGroupJumpPoint, oCError.ErrorText); 
            }
          }
        }
        else
        {
          if (oCError.IsWarning)
          {
            AddMessageJumpPoint(WarningGroupJumpPoint, oCError.ErrorText); 
          }
          else
          {
            AddMessageJumpPoint(ErrorGroupJumpPoint, oCError.ErrorText); 
          }
        }
      }

      return ErrorRootJumpPoint;
    }

    /// <summary>
    /// Text-only entries are plain GroupJumpPoints captioned with the message. They are typed
    /// ErrorMessagesGroup whether they sit under the error group or the warning group.
    /// </summary>
    private void AddMessageJumpPoint(Handler.JumpPoints.GroupJumpPoint poParentJP, string psInfoText)
    {
      Handler.JumpPoints.GroupJumpPoint oErrorgroupJP = new Handler.JumpPoints.GroupJumpPoint(poParentJP, psInfoText, "", Handler.JumpPoints.GroupJumpPoint.GroupTypes.ErrorMessagesGroup);
      poParentJP.Childs.Add(oErrorgroupJP);
    }

    private void AddItemJumpPoint(Handler.JumpPoints.GroupJumpPoint poParentJP, DatastoreItems.BaseItem poItem, string psInfoText)
    {
      Handler.JumpPoints.TreeJumpPoint oJP;

      // The target tree follows the root under which the item's declaration node lives. When none
      // of the three root types matches, it stays ClassTree.
      Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes eTreeType = Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.ClassTree;

      if (poItem.DeclarationNode.RootNode is TreeNodes.Branches.ClassTreeRootNode)
      {
        eTreeType = Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.ClassTree;
      }

      if (poItem.DeclarationNode.RootNode is TreeNodes.Branches.DocumentTreeRootNode)
      {
        eTreeType = Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.DocumentTree;
      }

      if (poItem.DeclarationNode.RootNode is TreeNodes.Branches.DialogTreeRootNode)
      {
        eTreeType = Handler.JumpPoints.TreeJumpPoint.TargetTreeTypes.DialogTree;
      }

      // If items and every unlisted item type jump straight to their declaration node.
      if (poItem is DatastoreItems.Branches.IfItem)
      {
        oJP = new Handler.JumpPoints.TreeJumpPoint(poParentJP, poItem.Name, psInfoText, poItem.DeclarationNode, eTreeType, poItem.DeclarationNode.FlatTreeOrder);
        poParentJP.Childs.Add(oJP);
      }
      else if (poItem is DatastoreItems.ClassElements.BaseClassFunctionItem)
      {
        // A function prefers the first referencing node found under the class tree root and keeps
        // its declaration node when there is none. For example, a function declared in the
        // document tree but referenced in the class tree jumps to the class tree node, while
        // eTreeType still follows the declaration node.
        TreeNodes.BaseNode oTNode = poItem.DeclarationNode;
        foreach (TreeNodes.BaseNode oNode in poItem.NodesRefHandler.References.Values)
        {
          if (oNode.RootNode is TreeNodes.Branches.ClassTreeRootNode)
          {
            oTNode = oNode;
            break;
          }
        }
        oJP = new Handler.JumpPoints.TreeJumpPoint(poParentJP, poItem.Name, psInfoText, oTNode, eTreeType, oTNode.FlatTreeOrder);
        poParentJP.Childs.Add(oJP);
      }
      else if (poItem is DatastoreItems.ClassElements.BaseClassVariableItem)
      {
        // Variables, and class items below, take the first referencing node under the class tree
        // root with no fallback. They therefore need at least one such reference before
        // oTNode.FlatTreeOrder is read.
        TreeNodes.BaseNode oTNode = null;
        foreach (TreeNodes.BaseNode oNode in poItem.NodesRefHandler.References.Values)
        {
          if (oNode.RootNode is TreeNodes.Branches.ClassTreeRootNode)
          {
            oTNode = oNode;
            break;
          }
        }
        oJP = new Handler.JumpPoints.TreeJumpPoint(poParentJP, poItem.Name, psInfoText, oTNode, eTreeType, oTNode.FlatTreeOrder);
        poParentJP.Childs.Add(oJP);
      }
      else if (poItem is DatastoreItems.Branches.ClassItem)
      {
        TreeNodes.BaseNode oTNode = null;
        foreach (TreeNodes.BaseNode oNode in poItem.NodesRefHandler.References.Values)
        {
          if (oNode.RootNode is TreeNodes.Branches.ClassTreeRootNode)
          {
            oTNode = oNode;
            break;
          }
        }
        oJP = new Handler.JumpPoints.TreeJumpPoint(poParentJP, poItem.Name, psInfoText, oTNode, eTreeType, oTNode.FlatTreeOrder);
        poParentJP.Childs.Add(oJP);
      }
      else
      {
        oJP = new Handler.JumpPoints.TreeJumpPoint(poParentJP, poItem.Name, psInfoText, poItem.DeclarationNode, eTreeType, poItem.DeclarationNode.FlatTreeOrder);
        poParentJP.Childs.Add(oJP);
      }
    }

    /// <summary>
    /// Calls the method through the evaluator
    /// </summary>
    /// <param name="poItem">Declared function within datastore</param>
    public static ExpressionEvaluator.Variables.AbstractVariable CallMethodItem(DatastoreItems.ClassElements.BaseClassFunctionItem poItem)
    {
      // Every branch needs a non-null RunningEvaluator on this thread, which CanItemInvoke checks.
      // Class tree functions are addressed by the class path built from their parent node, and
      // this cast requires that parent to be a ClassNode.
      if (poItem.DeclarationNode.RootNode is TreeNodes.Branches.ClassTreeRootNode)
      {
        return RunningEvaluator.CallMethod(((TreeNodes.Branches.ClassNode)poItem.DeclarationNode.ParentNode).BuildEvaluatorClassPath(), poItem.GetEvaluatorMethodName());
      }

      if (poItem.DeclarationNode.RootNode is TreeNodes.Branches.DocumentTreeRootNode)
      {
        // Document and dialog functions live in the shared classes that Compile registers under
        // exactly these names, so the strings must match there.
        return RunningEvaluator.CallMethod("DocumentElements", poItem.GetEvaluatorMethodName());
      } 
      
      if(poItem.DeclarationNode.RootNode is TreeNodes.Branches.DialogTreeRootNode)
      {
        return RunningEvaluator.CallMethod("DialogElements", poItem.GetEvaluatorMethodName());
      }

      // Reached for any function whose declaration root is none of the three tree roots.
      throw new Exception("Unbekannter Type für Methoden");
    }

    public static ExpressionEvaluator.Variables.AbstractVariable CallVariableItem(DatastoreItems.ClassElements.BaseClassVariableItem poItem)
    {
      // Variables are read from the class path of their parent ClassNode, using the same evaluator
      // naming call as methods. This needs that parent to be a ClassNode and a non-null
      // RunningEvaluator.
      return RunningEvaluator.GetVariable(((TreeNodes.Branches.ClassNode)poItem.DeclarationNode.ParentNode).BuildEvaluatorClassPath(), poItem.GetEvaluatorMethodName());
    }

    /// <summary>
    /// Checks, if stored data can be invoked by the evaluator
    /// </summary>
    /// <param name="poItem">ClassElement that should be checked</param>
    public static bool CanItemInvoke(DatastoreItems.ClassElements.BaseClassElementItem poItem)
    {
      //Methode soll externe Variablen usw abfangen
      //Item wurde geändert, breits beim letzen Compiler Lauf
      //Oder Anwendung hat gar keinen Compiler Lauf vorher gemacht

      if (poItem.IsCallableInLatestAssembly && RunningEvaluator != null && RunningEvaluator.HasAssembly())
      {
        // True only when the item was part of the latest compiled assembly and this thread holds
        // an evaluator that has an assembly.
        return true;
      }

      return false;
    }

    /// <summary>
    /// Compares each child of the branch with every sibling by item name, case-sensitively. A node
    /// also matches itself, so a count above one means a real duplicate and both nodes of a pair
    /// are reported; siblings A, B, A yield the first and the third. Recursion goes only into
    /// ClassNode children, so names are compared level by level.
    /// </summary>
    private void GetDuplicateElementInClassRec(TreeNodes.Branches.BaseBranchNode poBranchToCheck, List<TreeNodes.BaseNode> poErrorNodes)
    {
      foreach (TreeNodes.BaseNode oNode in poBranchToCheck.Nodes)
      {
        int oCount = 0;
        foreach (TreeNodes.BaseNode oNode2 in poBranchToCheck.Nodes)
        {
          if (oNode.Item.Name.Equals(oNode2.Item.Name))
          {
            oCount++;
          }
        }

        if (oCount > 1)
        {
          poErrorNodes.Add(oNode);
        }

        if (oNode is TreeNodes.Branches.ClassNode)
        {
          GetDuplicateElementInClassRec((TreeNodes.Branches.BaseBranchNode)oNode, poErrorNodes);
        }
      }
    }

    private List<TreeNodes.BaseNode> GetDuplicateElementNamNodes(TreeNodes.Branches.ClassTreeRootNode poClassRoot)
    {
      List<TreeNodes.BaseNode> oPErrorNodes = null;
      oPErrorNodes = new List<TreeNodes.BaseNode>();

      GetDuplicateElementInClassRec(poClassRoot, oPErrorNodes);

      return oPErrorNodes;
    }

    private List<TreeNodes.BaseNode> GetDuplicateChartNameNodes(TreeNodes.Branches.DocumentTreeRootNode poDocumentRoot)
    {
      List<TreeNodes.BaseNode> oPErrorNodes = null;
      oPErrorNodes = new List<TreeNodes.BaseNode>();

      List<TreeNodes.Branches.ChartNode> oCNodeList = poDocumentRoot.GetAllChildNodesByTypeRecursivly<TreeNodes.Branches.ChartNode>();

      Dictionary<string, TreeNodes.Branches.ChartNode> oFilenames = new Dictionary<string, TreeNodes.Branches.ChartNode>();
      if (oCNodeList != null && oCNodeList.Count > 0)
      {
        foreach (TreeNodes.Branches.ChartNode oNode in oCNodeList)
        {
          string sFileName = oNode.GetXLSChartFilename();

          // Charts are keyed by their generated XLS chart file name. Each later chart with a name
          // already taken is added together with the first chart holding it, so for three charts
          // sharing one name the first chart appears twice.
          if (oFilenames.Keys.Contains(sFileName))
          {
            oPErrorNodes.Add(oNode);
            oPErrorNodes.Add(oFilenames[sFileName]);
          }
          else
          {
            oFilenames.Add(sFileName, oNode);
          }
        }
      }

      return oPErrorNodes;
    }

    private List<TreeNodes.BaseNode> GetEmptyChartNameNodes(TreeNodes.Branches.DocumentTreeRootNode poDocumentRoot)
    {
      List<TreeNodes.BaseNode> oPErrorNodes = null;
      oPErrorNodes = new List<TreeNodes.BaseNode>();

      List<TreeNodes.Branches.ChartNode> oCNodeList = poDocumentRoot.GetAllChildNodesByTypeRecursivly<TreeNodes.Branches.ChartNode>();
      if (oCNodeList != null && oCNodeList.Count > 0)
      {
        foreach (TreeNodes.Branches.ChartNode oNode in oCNodeList)
        {
          // A chart counts as untitled when its overload text is empty or only whitespace.
          if (string.IsNullOrEmpty(oNode.OverloadText().Trim()))
          {
            oPErrorNodes.Add(oNode);
          }
        }
      }

      return oPErrorNodes;
    }

    /// <summary>
    /// A node whose type its parent's AppendAllowed rejects is reported, and its subtree is not
    /// searched, so only the topmost misplaced node of a subtree is listed. Root nodes have no
    /// parent to check and are only descended into.
    /// </summary>
    private void GetStructureErrorNodesRec(TreeNodes.BaseNode poNodeToCheck, List<TreeNodes.BaseNode> poList)
    {
      bool bFound = false;
      if (!(poNodeToCheck is TreeNodes.Branches.BaseTreeRootNode))
      {
        //rootnodes cannot be checked
        if ((!poNodeToCheck.ParentNode.AppendAllowed(poNodeToCheck.GetType())))
        {
          poList.Add(poNodeToCheck);
          bFound = true;
        }
      }
      
      if (!bFound && poNodeToCheck is TreeNodes.Branches.BaseBranchNode)
      {
        foreach (TreeNodes.BaseNode oNode2 in ((TreeNodes.Branches.BaseBranchNode)poNodeToCheck).Nodes)
        {
          GetStructureErrorNodesRec(oNode2, poList);
        }
      }
    }

    private List<TreeNodes.BaseNode> GetStructureErrorNodes(Datastore poDatastore, TreeNodes.Branches.ClassTreeRootNode poClassRoot, TreeNodes.Branches.DocumentTreeRootNode poDocumentRoot, TreeNodes.Branches.DialogTreeRootNode poDialogRoot)
    {
      List<TreeNodes.BaseNode> oPErrorNodes = null;
      oPErrorNodes = new List<TreeNodes.BaseNode>();

      GetStructureErrorNodesRec(poClassRoot, oPErrorNodes);
      GetStructureErrorNodesRec(poDocumentRoot, oPErrorNodes);
      GetStructureErrorNodesRec(poDialogRoot, oPErrorNodes);

      return oPErrorNodes;
    }

    private List<Tuple<TreeNodes.BaseNode,string>> GetDeclarationErrorNodes(Datastore poDatastore, TreeNodes.Branches.ClassTreeRootNode poClassRoot, TreeNodes.Branches.DocumentTreeRootNode poDocumentRoot, TreeNodes.Branches.DialogTreeRootNode poDialogRoot)
    {
      List<Tuple<TreeNodes.BaseNode,string>> oPErrorNodes = null;
      oPErrorNodes = new List<Tuple<TreeNodes.BaseNode, string>>();

      // Each declaration error of a variable item becomes its own entry against the variable's
      // declaration node.
      foreach (DatastoreItems.ClassElements.BaseClassVariableItem oItem in poDatastore.GetItems<DatastoreItems.ClassElements.BaseClassVariableItem>())
      {
        List<string> sErrors = oItem.GetDeclarationErrors();
        if (sErrors.Count > 0)
        {
          foreach (string sError in sErrors)
          {
            oPErrorNodes.Add(new Tuple<TreeNodes.BaseNode, string>(oItem.DeclarationNode, sError));
          }
        }
      }

      foreach (DatastoreItems.Contents.IndividualizationRefItem oItem in poDatastore.GetItems<DatastoreItems.Contents.IndividualizationRefItem>())
      {
        // An individualization reference needs a block element key that is both set and found in
        // the document tree. An empty GUID and an unknown key give different messages.
        if (oItem.BlockElementKey.Equals(Guid.Empty))
        {
          oPErrorNodes.Add(new Tuple<TreeNodes.BaseNode, string>(oItem.DeclarationNode, "Überarbeitung ohne gesetzten Verweis."));
        }
        else
        {
          if (poDocumentRoot.FindNodeByKey(oItem.BlockElementKey) == null)
          {
            oPErrorNodes.Add(new Tuple<TreeNodes.BaseNode, string>(oItem.DeclarationNode, "Der angegeben Verweis für die Überarbeitung existiert nicht im Dokument."));
          }
        }
      }

      
      List<DatastoreItems.Branches.TableItem> oTables = poDatastore.GetItems<DatastoreItems.Branches.TableItem>();
      if (oTables != null)
      {
        foreach (DatastoreItems.Branches.TableItem oItem in oTables)
        {
          // The cast requires every table item's declaration node to be a TableNode.
          TreeNodes.Branches.TableNode oTableNode = (TreeNodes.Branches.TableNode) oItem.DeclarationNode;

          List<TreeNodes.Branches.TableRowNode> oTableRows = oTableNode.GetAllChildNodesByTypeRecursivly<TreeNodes.Branches.TableRowNode>();
          if (oTableRows != null)
          {
            // iCount starts at -1 and takes the cell count of the first row that has a cell list,
            // and later rows are compared with it. Rows with 3, 3 and 2 cells report only the
            // third row.
            int iCount = -1;

            foreach (TreeNodes.Branches.TableRowNode oRowItem in oTableRows)
            {
              List<TreeNodes.Branches.TableCellNode> oTableCells = oRowItem.GetAllChildNodesByTypeRecursivly<TreeNodes.Branches.TableCellNode>();
              if (oTableCells != null)
              {
                if (iCount == -1)
                {
                  iCount = oTableCells.Count;
                }

                if (oTableCells.Count != iCount)
                {
                  oPErrorNodes.Add(new Tuple<TreeNodes.BaseNode, string>(oRowItem, "Zeile enthält eine unterschiedliche Anzahl Zellen!"));
                }
              }
              else
              {
                oPErrorNodes.Add(new Tuple<TreeNodes.BaseNode, string>(oRowItem, "Zeile enthält keine Zellen!"));
              }
            }
          }
          else
          {
            oPErrorNodes.Add(new Tuple<TreeNodes.BaseNode, string>(oTableNode, "Tabelle enthält keine Zeilen!"));
          }

        }
      }

      return oPErrorNodes;
    }

    public bool IsCompiled()
    {
      // False when this thread has no evaluator or its evaluator holds no assembly.
      if (RunningEvaluator == null || !RunningEvaluator.HasAssembly())
      {
        return false;
      } 
      else
      {
        return true;
      }
    }

    public Handler.JumpPoints.GroupJumpPoint Compile(Datastore poDatastore, TreeNodes.Branches.ClassTreeRootNode poClassRoot, TreeNodes.Branches.DocumentTreeRootNode poDocumentRoot, TreeNodes.Branches.DialogTreeRootNode poDialogRoot)
    {
      Handler.JumpPoints.GroupJumpPoint oErrorJP = null;
      oErrorJP = null;

      moLogger.Info("Assembly wird compiliert...");

      Evaluator oExprEval = new Evaluator();
      // Class tree content is added without an enclosing class, while document and dialog content
      // goes into the two shared classes registered before each fill.
      poClassRoot.FillExpressionEvaluator(oExprEval, null);

      ExpressionEvaluator.Deklarations.Classes.SharedClass oDocClass = new ExpressionEvaluator.Deklarations.Classes.SharedClass("DocumentElements");
      oExprEval.RegisterClassDeklaration(oDocClass);
      poDocumentRoot.FillExpressionEvaluator(oExprEval,oDocClass);

      ExpressionEvaluator.Deklarations.Classes.SharedClass oDialogClass = new ExpressionEvaluator.Deklarations.Classes.SharedClass("DialogElements");
      oExprEval.RegisterClassDeklaration(oDialogClass);
      poDialogRoot.FillExpressionEvaluator(oExprEval, oDialogClass);


      // These checks read the tree state and do not depend on the compiler result.
      List<TreeNodes.BaseNode> oDuplicateNamesNodeList = GetDuplicateElementNamNodes(poClassRoot);
      List<TreeNodes.BaseNode> oStructureErrorNodeList = GetStructureErrorNodes(poDatastore, poClassRoot, poDocumentRoot, poDialogRoot);
      List<Tuple<TreeNodes.BaseNode, string>> oDeclarationErrorNodeList = GetDeclarationErrorNodes(poDatastore, poClassRoot, poDocumentRoot, poDialogRoot);

      // The chart lists stay empty unless the clean path below fills them.
      List<TreeNodes.BaseNode> oDuplicateChartNameNodeList = new List<TreeNodes.BaseNode>();
      List<TreeNodes.BaseNode> oEmpyChartNameNodeList = new List<TreeNodes.BaseNode>();

      CompilerResults oResult = oExprEval.Compile();

      // Only a clean compile with no duplicate names replaces the evaluator. Structure and
      // declaration errors are reported but do not block adoption.
      if (!oResult.Errors.HasErrors && oDuplicateNamesNodeList.Count ==0)
      {
        if (RunningEvaluator != null)
        {
          // The old evaluator is cleared before the new one takes its place.
          RunningEvaluator.Clear();
        }

        RunningEvaluator = oExprEval;

        // Both setup passes run on all three trees after RunningEvaluator already points to the
        // new evaluator.
        poClassRoot.SetupAfterCompileSuccess();
        poDocumentRoot.SetupAfterCompileSuccess();
        poDialogRoot.SetupAfterCompileSuccess();

        poClassRoot.SetExpressionEvaluatorValue();
        poDocumentRoot.SetExpressionEvaluatorValue();
        poDialogRoot.SetExpressionEvaluatorValue();

        // In this branch the duplicate count is already zero, so structure or declaration errors
        // decide. The non-short-circuit | evaluates every count, which gives the same result.
        if (oDuplicateNamesNodeList.Count > 0 | oStructureErrorNodeList.Count > 0 | oDeclarationErrorNodeList.Count > 0)
        {
          oErrorJP = BuidCompilerResultJumpPoints(poDatastore, oDuplicateChartNameNodeList, oEmpyChartNameNodeList, oDuplicateNamesNodeList, oStructureErrorNodeList, oDeclarationErrorNodeList, oResult, oExprEval);
        }
        else
        {
          // Chart checks run only when no other problem was found. If they find nothing either,
          // oErrorJP stays null, even when the compiler reported warnings.
          oEmpyChartNameNodeList = GetEmptyChartNameNodes(poDocumentRoot);
          oDuplicateChartNameNodeList = GetDuplicateChartNameNodes(poDocumentRoot);
          if (oDuplicateChartNameNodeList.Count > 0 | oEmpyChartNameNodeList.Count >0)
          {
            oErrorJP = BuidCompilerResultJumpPoints(poDatastore, oDuplicateChartNameNodeList, oEmpyChartNameNodeList, oDuplicateNamesNodeList, oStructureErrorNodeList, oDeclarationErrorNodeList, oResult, oExprEval);
          }
        }
      }
      else
      {
        // A failed compile or duplicate names keeps the previous evaluator, and the chart lists
        // are passed empty.
        oErrorJP = BuidCompilerResultJumpPoints(poDatastore, oDuplicateChartNameNodeList, oEmpyChartNameNodeList, oDuplicateNamesNodeList, oStructureErrorNodeList, oDeclarationErrorNodeList, oResult, oExprEval);
      }

      moLogger.Info("Compilieren beendet...");

      return oErrorJP;
    }
  }
}
