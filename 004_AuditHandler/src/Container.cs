/*
 * Holds the state of one opened audit container and runs searches and archive queries against it.
 * The database records for assessment, subject, template, users, user groups, their relations and
 * time entries sit in plain fields exposed by properties, next to the datastore, document, class
 * and dialog tree handlers. Both search methods walk the items from DatastoreHandler and filter
 * them. Every tree node that references a hit becomes a TreeJumpPoint under one of three group
 * jump points (class, document, dialog) below a search root. GetArchiveRecords walks the same
 * items and flattens their values, adaptions, notes, flags and external references into archive
 * records. DatastoreHandler must be set before any of these run, because it is used without a null
 * check.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

using ValbeTo;
using AEZip;

using auditDAO.Records;

using AuditHandler.Archive;
using AuditHandler.ContainerInfo;
using AuditHandler.Search;

using AuditData;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.Handler;
using AuditData.Handler.JumpPoints;
using AuditData.Serializer;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;

namespace AuditHandler
{
    public sealed partial class Container : IDisposable
    {
        #region Members

        #region Private Variables

        /// <summary>
        /// Backing field for the _AssemblyBuilder property; the code here reads and writes it only
        /// through that property, so every access goes through the synchronized accessors.
        /// </summary>
        private AssemblyBuilder __AssemblyBuilder;
        private Random rnd = new Random();
        private long mlRandomValueTextCount = 0;
        /// <summary>
        /// Starts as an empty string, so CurrentContainerFilename returns "" rather than null until
        /// something assigns a file name.
        /// </summary>
        private string _CurrentContainerFilename = string.Empty;

        /// <summary>
        /// Both accessors are marked MethodImplOptions.Synchronized, which locks this Container
        /// instance for the duration of each get or set, so a swap of the builder reference and a
        /// concurrent read are serialized with other synchronized members of the same instance.
        /// </summary>
        private AssemblyBuilder _AssemblyBuilder
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get => __AssemblyBuilder;
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set => __AssemblyBuilder = value;
        }

        private DocumentBuilder _DocumentBuilder = new DocumentBuilder();
        private ContainerMetaData _MetaData = new ContainerMetaData();
        private auditDAO.Records.AssessmentsRecord _AssessmentRecord;
        private auditDAO.Records.SubjectsRecord _SubjectRecord;
        private auditDAO.Records.TemplatesRecord _TemplateRecord;
        private List<auditDAO.Records.UsersRecord> _UserRecords;
        private List<auditDAO.Records.UsergroupsRecord> _UsergroupRecords;
        private List<auditDAO.Records.UsergroupUserRecord> _UsergroupUserRecords;
        private List<auditDAO.Records.AssessmentUserRecord> _AssessmentUserRelationRecords;
        private List<auditDAO.Records.AssessmentUsergroupRecord> _AssessmentUsergroupRelationRecords;
        private List<auditDAO.Records.TimeEntriesRecord> _TimeEntryRecords;
        private AuditData.Handler.Datastore _DatastoreHandler;
        private AuditData.Handler.DocumentTree _DocumentTreeHandler;
        private AuditData.Handler.ClassTree _ClasstreeHandler;
        private AuditData.Handler.DialogTree _DialogTreeHandler;
        private GroupJumpPoint _CompilerJPTree;
        private string msAMUserRecords = string.Empty;
        private string msAMUsergroupRecords = string.Empty;
        private string msAMUsergroupUserRecords = string.Empty;
        private string msAMAssessmentUserRelationRecords = string.Empty;
        private string msAMAssessmentUsergroupRelationRecords = string.Empty;
        private string msAMAssessmentRecord = string.Empty;
        private string msAMSubjectRecord = string.Empty;
        private string msAMTemplateRecord = string.Empty;
        private string msAMTimeEntryRecords = string.Empty;
        private bool disposedValue;
        private bool _ConvertedOnLoadAndUnsaved;
        /// <summary>
        /// This flag and the four availability flags after it start as true, so a new Container
        /// reports every part as available until a caller clears one.
        /// </summary>
        private bool _AMRecordsAvailable = true;
        private bool _DialogTreevailable = true;
        private bool _ClassTreeAvailable = true;
        private bool _DocumentTreeAvailable = true;
        private bool _DatastoreAvailable = true;
        private bool _DirtyFlag;
        private long SectionVPos;

        #endregion

        #region Public Variables

        /// <summary>
        /// Nested map from an outer Guid to an inner Guid-to-ChapterNode dictionary; it is created
        /// empty and is public, so callers fill and read it directly.
        /// </summary>
        public Dictionary<Guid, Dictionary<Guid, ChapterNode>> ChaptersByClassElement = new Dictionary<Guid, Dictionary<Guid, ChapterNode>>();
        /// <summary>
        /// Like ChaptersByClassElement, but each outer entry pairs a long with the inner
        /// Guid-to-SegmentNode dictionary; Tuple is immutable, so changing the long means replacing
        /// the whole entry.
        /// </summary>
        public Dictionary<Guid, Tuple<long, Dictionary<Guid, SegmentNode>>> SectionsByClassElement = new Dictionary<Guid, Tuple<long, Dictionary<Guid, SegmentNode>>>();
        public bool IsTemplate;
        public bool IgnorePermissions;

        #endregion

        #endregion

        public Container()
        {
            // Assigns through the synchronized setter, so even the assignment made during
            // construction takes the instance lock.
            _AssemblyBuilder = new AssemblyBuilder();
        }

        #region Attributes


        public bool ConvertedOnLoadAndUnsaved => _ConvertedOnLoadAndUnsaved;

        public bool AMRecordsAvailable
        {
            get => _AMRecordsAvailable;
            set => _AMRecordsAvailable = value;
        }

        public bool DialogTreeAvailable
        {
            get => _DialogTreevailable;
            set => _DialogTreevailable = value;
        }

        public bool ClassTreeAvailable
        {
            get => _ClassTreeAvailable;
            set => _ClassTreeAvailable = value;
        }

        public bool DocumentTreeAvailable
        {
            get => _DocumentTreeAvailable;
            set => _DocumentTreeAvailable = value;
        }

        public bool DatastoreAvailable
        {
            get => _DatastoreAvailable;
            set => _DatastoreAvailable = value;
        }

        public bool DirtyFlag
        {
            get => _DirtyFlag;
            set => _DirtyFlag = value;
        }

        public List<auditDAO.Records.TimeEntriesRecord> TimeEntryRecords
        {
            get => _TimeEntryRecords;
            set => _TimeEntryRecords = value;
        }

        public ContainerMetaData MetaData => _MetaData;

        public DocumentBuilder DocumentBuilder => _DocumentBuilder;

        /// <summary>
        /// Gibt eine Liste von Records mit Zuordnungen der Benutzergruppen von Assessments zurück
        /// </summary>
        public List<auditDAO.Records.AssessmentUsergroupRecord> AssessmentUsergroupRelationRecords
        {
            get => _AssessmentUsergroupRelationRecords;
            set => _AssessmentUsergroupRelationRecords = value;
        }

        /// <summary>
        /// Gibt der Record des Assessments zurück
        /// </summary>
        public auditDAO.Records.AssessmentsRecord AssessmentRecord
        {
            get => _AssessmentRecord;
            set => _AssessmentRecord = value;
        }

        /// <summary>
        /// Gibt den Record des Auftraggebers zurück
        /// </summary>
        public auditDAO.Records.SubjectsRecord SubjectRecord
        {
            get => _SubjectRecord;
            set => _SubjectRecord = value;
        }

        /// <summary>
        /// Gibt den Record des in einer Vorlage gespeicherten Templates zurück
        /// </summary>
        public auditDAO.Records.TemplatesRecord TemplateRecord
        {
            get => _TemplateRecord;
            set => _TemplateRecord = value;
        }

        /// <summary>
        /// Gibt eine Liste von Benutzergruppen, die auf diese(m) Container zugreifen können zurück
        /// </summary>
        public List<auditDAO.Records.UsergroupsRecord> UsergroupRecords
        {
            get => _UsergroupRecords;
            set => _UsergroupRecords = value;
        }

        /// <summary>
        /// Gibt eine Liste von Benutzer-Records von Benutzergruppen, die auf diese(m) 
        /// Container zugreifen können zurück
        /// </summary>
        public List<auditDAO.Records.UsergroupUserRecord> UsergroupUserRecords
        {
            get => _UsergroupUserRecords;
            set => _UsergroupUserRecords = value;
        }

        /// <summary>
        /// Gibt eine Liste von Benutzern, die auf diese(m) Container 
        /// zugreifen können zurück
        /// </summary>
        public List<auditDAO.Records.UsersRecord> UserRecords
        {
            get => _UserRecords;
            set => _UserRecords = value;
        }

        /// <summary>
        /// Gibt eine Liste von Records mit Zuordnungen der Benutzer zum Assessment zurück
        /// </summary>
        public List<auditDAO.Records.AssessmentUserRecord> AssessmentUserRelationRecords
        {
            get => _AssessmentUserRelationRecords;
            set => _AssessmentUserRelationRecords = value;
        }

        /// <summary>
        /// Stellt dieser Instanz ansprechbar zur Verfügung
        /// der Zugriff auf den im ModelBuilder gebauten Datastore erhält durch 
        /// das Liefern einer Instanz des Typen Datastore, der die meisten 
        /// fuktionalen Komponente des Datastores aufnimmt.
        /// </summary>
        /// <returns>Eine Datastore-Instanz</returns>
        public Datastore DatastoreHandler => _DatastoreHandler;
        /// <summary>
        /// Stellt dieser Instanz ansprechbar zur Verfügung
        /// der Zugriff auf den im Assemblybuilder gebauten Dokumentenbaum 
        /// erhält durch Liefern einer Instanz des Typen DocumentTree, der die meisten 
        /// Funktionalen Komponente des Dokumentenbaum aufnimmt.
        /// 
        /// </summary>
        /// <returns>Eine DocumentTree-Instanz</returns>
        public DocumentTree DocumentTreeHandler => _DocumentTreeHandler;
        /// <summary>
        /// Stellt dieser Instanz ansprechbar zur Verfügung
        /// der Zugriff auf den im Assemblybuilder gebauten Dialogbaum erhält 
        /// durch Liefern einer Instanz des Typen DialogTree, der die meisten Funktionalen 
        /// Komponente des Dialogbaum aufnimmt.
        /// </summary>
        /// <returns>Eine DialogTree-Instanz</returns>
        public DialogTree DialogTreeHandler => _DialogTreeHandler;
        /// <summary>
        /// Stellt dieser Instanz ansprechbar zur Verfügung
        /// der Zugriff auf den im Assemblybuilder gebauten Klassenbaum erhält 
        /// durch Liefern einer Instanz des Typen ClassTree, der die meisten Funktionalen 
        /// Komponente des Klassenbaum aufnimmt.
        /// </summary>
        /// <returns>Eine ClassTree-Instanz</returns>
        public ClassTree ClasstreeHandler => _ClasstreeHandler;
        /// <summary>
        /// Returns the GroupJumpPoint field typed as its BaseJumpPoint base, so callers see only
        /// the base members unless they cast.
        /// </summary>
        public BaseJumpPoint CompilerJPTree => _CompilerJPTree;

        /// <summary>
        /// Gibt den aktuell geöffneten Container als Name dem Dateisystem bekannt zurück
        /// </summary>
        public string CurrentContainerFilename => _CurrentContainerFilename;

        #endregion

        #region Search Methods

        /// <summary>
        /// Turns one referencing tree node into a TreeJumpPoint and files it under the group for
        /// the tree the node belongs to. The tree is chosen by the type of the RootNode of the
        /// node's parent, not of the node itself, so ParentNode must be non-null for every node
        /// passed in.
        /// </summary>
        private void AddFindNode(BaseNode loADNodeToAdd, GroupJumpPoint loClassRoot, GroupJumpPoint loDocumentRoot,
            GroupJumpPoint loDialogRoot, string psDetailText, bool pbIgnoreDialogTextOverloads)
        {
            // TraceEnterMethods and TraceLeaveMethods bracket the method; the exception for an
            // unknown root leaves before the leave trace is written.
            Logging.TraceEnterMethods();
            // Caps the detail text for display. A 350-character string becomes its first 200
            // characters plus "...", 203 characters in all. Null or shorter text passes through
            // unchanged.
            string lsXTraceDetailText = psDetailText;
            if (psDetailText != null && psDetailText.Length > 200)
            {
                lsXTraceDetailText = psDetailText.Substring(0, 200) + "...";
            }

            if (loADNodeToAdd.ParentNode.RootNode is ClassTreeRootNode)
            {
                // Class tree hits are added as built, with no text substitution, unlike the
                // document tree hits below.
                TreeJumpPoint loFindNode = new TreeJumpPoint(loClassRoot, loADNodeToAdd.Item.Name,
                    lsXTraceDetailText, loADNodeToAdd, TreeJumpPoint.TargetTreeTypes.ClassTree, loADNodeToAdd.FlatTreeOrder);
                loClassRoot.Childs.Add(loFindNode);
            }
            else if (loADNodeToAdd.ParentNode.RootNode is DocumentTreeRootNode)
            {
                TreeJumpPoint loFindNode = new TreeJumpPoint(loDocumentRoot, loADNodeToAdd.Item.Name,
                    lsXTraceDetailText, loADNodeToAdd, TreeJumpPoint.TargetTreeTypes.DocumentTree, loADNodeToAdd.FlatTreeOrder);
                // Document branch nodes may supply overload text; when it is non-empty it is
                // written to Text and overrides whatever the constructor set from the item name.
                if (loADNodeToAdd is BaseBranchNode)
                {
                    string lsOverloadText = (loADNodeToAdd as BaseBranchNode).OverloadText();
                    if (!string.IsNullOrEmpty(lsOverloadText))
                    {
                        loFindNode.Text = lsOverloadText;
                    }
                }

                loDocumentRoot.Childs.Add(loFindNode);
            }
            else if (loADNodeToAdd.ParentNode.RootNode is DialogTreeRootNode)
            {
                // With pbIgnoreDialogTextOverloads set, dialog nodes whose parent is a
                // PropertyOverloadTextNode are skipped; with it cleared, every dialog node gets a
                // jump point. Both callers in this class pass true.
                if (!pbIgnoreDialogTextOverloads || !(loADNodeToAdd.ParentNode is PropertyOverloadTextNode))
                {
                    TreeJumpPoint loFindNode = new TreeJumpPoint(loDialogRoot, loADNodeToAdd.Item.Name,
                        lsXTraceDetailText, loADNodeToAdd, TreeJumpPoint.TargetTreeTypes.DialogTree, loADNodeToAdd.FlatTreeOrder);
                    loDialogRoot.Childs.Add(loFindNode);
                }
            }
            else if (loADNodeToAdd.ParentNode.RootNode is ParameterTreeRootNode)
            {
            }
            else
            {
                // Reached only for a root type outside the four handled ones; parameter tree nodes
                // go into the empty branch above and are dropped without a jump point instead of
                // reaching this throw.
                throw new Exception("Unbekannte RootNode gesetzt!");
            }

            Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Adds one jump point for each tree node that references poItem, taken from the item's
        /// NodesRefHandler, so a single matching item can appear several times across the class,
        /// document and dialog groups. The full detail text is handed on, and AddFindNode applies
        /// the 200-character cap itself.
        /// </summary>
        private void AddFindNodesForItem(GroupJumpPoint poClassRoot, GroupJumpPoint poDocumentRoot, GroupJumpPoint poDialogRoot,
            BaseItem poItem, string psDetailText, bool pbIgnoreTextOverloads)
        {
            Logging.TraceEnterMethods();
            string lsXTraceDetailText = psDetailText;
            if (psDetailText != null && psDetailText.Length > 200)
            {
                string.Concat(psDetailText.Substring(0, 200), "...");
            }

            /* Dieses Ziel ist nur eins von vermutlich mehreren in der Anwendungsstruktur auf das gefunden wird
                        */
            foreach (BaseNode loADNode in poItem.NodesRefHandler.References.Values)
            {
                AddFindNode(loADNode, poClassRoot, poDocumentRoot, poDialogRoot, psDetailText, pbIgnoreTextOverloads);
            }

            Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Durchläuft alle Felder manueller Ausfüllung und gleicht
        /// den angegebene Kriterien ab.
        /// </summary>
        /// <param name="psWinUser">Windowsbenutzer, der gerade am Audit arbeitet</param>
        /// <param name="psTempPath">Temporärer Pfad</param>
        /// <param name="poSearchSettings">Gesetzte Optionen des Fragenfilters</param>
        /// <param name="liCurrentUserLevel">Benutzerrechte des aktuellen Benutzers</param>
        /// <returns></returns>
        public GroupJumpPoint GetQuestionSearchJumpPoints(string psTempPath, Search.QuestionSearch poSearchSettings, string psWinUser, int liCurrentUserLevel)
        {
            Logging.TraceEnterMethods();
            // Builds the result skeleton: a search root titled with the search's short
            // description, holding the class, document and dialog groups as its three children in
            // that order.
            GroupJumpPoint loResultRoot = new GroupJumpPoint(null, poSearchSettings.GetSearchShortDescription(), "", GroupJumpPoint.GroupTypes.SearchRootGroup);
            GroupJumpPoint loClassRoot = new GroupJumpPoint(loResultRoot, "", "", GroupJumpPoint.GroupTypes.SearchClassGroup);
            loResultRoot.Childs.Add(loClassRoot);
            GroupJumpPoint loDocumentRoot = new GroupJumpPoint(loResultRoot, "", "", GroupJumpPoint.GroupTypes.SearchDocumentGroup);
            loResultRoot.Childs.Add(loDocumentRoot);
            GroupJumpPoint loDialogRoot = new GroupJumpPoint(loResultRoot, "", "", GroupJumpPoint.GroupTypes.SearchDialogGroup);
            loResultRoot.Childs.Add(loDialogRoot);

            int liMatchCount = 0;

            // Only variable items are considered. Each one passes through a chain of filters that
            // can set lbDoIgnoreItem but never clear it, so the first filter that fails excludes
            // the item from matching.
            foreach (BaseClassVariableItem loItem in DatastoreHandler.GetItems<BaseClassVariableItem>())
            {
                bool lbDoIgnoreItem = false;

                // Zuerst die Verknüpfungen zu den Freigaben
                if (!loItem.IsInMatrix && !loItem.IsInDialogs)
                {
                    lbDoIgnoreItem = true;
                }

                if (!lbDoIgnoreItem)
                {
                    if (loItem.IsInMatrix && !loItem.IsInDialogs && !loItem.IsInDocument)
                    {
                        lbDoIgnoreItem = true;
                    }
                }

                if (!lbDoIgnoreItem)
                {
                    // Wird das Modell in den Dialogen aktiv ausgefüllt?
                    if (poSearchSettings.QuestionSwitchType == QuestionSearch.QuestionSwitchTypes.SwitchActive)
                    {
                        if (!lbDoIgnoreItem)
                        {
                            if (loItem.IsInDialogs)
                            {
                                if (!lbDoIgnoreItem)
                                {
                                    if (!loItem.IsInputActivated)
                                    {
                                        lbDoIgnoreItem = true;
                                    }
                                }

                            }
                            else
                            {
                                if (!loItem.IsInMatrix)
                                {
                                    lbDoIgnoreItem = true;
                                }
                            }
                        }
                    }
                }

                if (!lbDoIgnoreItem)
                {
                    // Wird das Modell in den Dialogen nicht aktiv ausgefüllt?
                    if (poSearchSettings.QuestionSwitchType == QuestionSearch.QuestionSwitchTypes.SwitchInactive)
                    {
                        if (!lbDoIgnoreItem)
                        {
                            if (loItem.IsInDialogs)
                            {
                                if (!lbDoIgnoreItem)
                                {
                                    if (loItem.IsInputActivated)
                                    {
                                        lbDoIgnoreItem = true;
                                    }
                                }

                            }
                            else
                            {
                                if (loItem.IsInMatrix)
                                {
                                    lbDoIgnoreItem = true;
                                }
                            }
                        }
                    }
                }

                if (!lbDoIgnoreItem)
                {
                    // PermissionSet and PermissionNotSet look only at whether the Permissions
                    // collection has entries; a null collection counts as empty in both checks.
                    if (poSearchSettings.QuestionPermissionType == QuestionSearch.QuestionPermissionTypes.PermissionSet)
                    {
                        // Keine Freigabe -> Frage wird übersprungen
                        if (loItem.Permissions == null || loItem.Permissions.Count == 0)
                        {
                            lbDoIgnoreItem = true;
                        }
                    }
                }

                if (!lbDoIgnoreItem)
                {
                    if (poSearchSettings.QuestionPermissionType == QuestionSearch.QuestionPermissionTypes.PermissionNotSet)
                    {
                        // Freigabe vorhanden -> Frage wird übersprungen
                        if (loItem.Permissions != null && loItem.Permissions.Count > 0)
                        {
                            lbDoIgnoreItem = true;
                        }
                    }
                }


                // Suche auf Fragen eingeschränken, die freigegeben sind für aktuellen Benutzer
                if (!lbDoIgnoreItem)
                {
                    // PermissionSetToMe hands the decision to HasPermission with the Windows user
                    // and the numeric user level; the other permission modes never make this call.
                    if (poSearchSettings.QuestionPermissionType == QuestionSearch.QuestionPermissionTypes.PermissionSetToMe)
                    {
                        if (!HasPermission(loItem.Permissions, psWinUser, liCurrentUserLevel))
                        {
                            lbDoIgnoreItem = true;
                        }
                    }
                }

                // Auf eigene Fragen einschränken
                if (!lbDoIgnoreItem)
                {
                    // Keeps only items whose value was last changed by psWinUser; string.Equals
                    // compares ordinally and case-sensitively, so a login that differs only in
                    // case is excluded.
                    if (poSearchSettings.AOwnAssignment)
                    {
                        if (!loItem.ValueModifyWinLogin.Equals(psWinUser))
                        {
                            lbDoIgnoreItem = true;
                        }
                    }
                }

                // Auf Fragen einschränken, die in keinem Dokument genutzt werden
                if (!lbDoIgnoreItem)
                {
                    // With QDocumentation set, items used anywhere under the document tree root
                    // are dropped, which leaves questions that no document uses; this path needs
                    // DocumentTreeHandler to be set.
                    if (poSearchSettings.QDocumentation)
                    {
                        if (loItem.IsUsedInTree(DocumentTreeHandler.RootNode))
                        {
                            lbDoIgnoreItem = true;
                        }
                    }
                }

                // Suchergebnis wird aufgebaut, sofern nicht eine der obigen Bedingungen die Liste leert
                if (!lbDoIgnoreItem)
                {
                    string lsResultDetailString = "";
                    // Match decides whether the item is a hit and fills the detail string through
                    // the ref parameter; that string is passed to every jump point created for the
                    // item.
                    if (poSearchSettings.Match(loItem, psTempPath, ref lsResultDetailString))
                    {
                        AddFindNodesForItem(loClassRoot, loDocumentRoot, loDialogRoot, loItem, lsResultDetailString, true);
                        liMatchCount++;
                    }

                    // The limit counts matching items, not jump points, and the test uses >, so
                    // with MatchLimit 10 the loop stops right after the eleventh match has been
                    // added.
                    if (liMatchCount > poSearchSettings.MatchLimit)
                    {
                        break;
                    }
                }

            }

            // Leere Gruppe löschen
            for (int i = loResultRoot.Childs.Count - 1; i >= 0; i--)
            {
                // Walks backwards so that RemoveAt does not shift entries that have not been
                // visited yet. A group with no hits is removed from the root; for example, a
                // search that hits only dialog nodes returns a root holding just the dialog group.
                if (loResultRoot.Childs[i].Childs.Count == 0)
                {
                    loResultRoot.Childs.RemoveAt(i);
                }
            }

            // Sorting runs after removal but still reaches removed groups through the locals,
            // which does no harm because they are empty. Enumerable.OrderBy is stable, so hits
            // with equal OrderIndex keep the order in which they were added.
            loDocumentRoot.Childs = loDocumentRoot.Childs.OrderBy(x => x.OrderIndex).ToList();
            loClassRoot.Childs = loClassRoot.Childs.OrderBy(x => x.OrderIndex).ToList();
            loDialogRoot.Childs = loDialogRoot.Childs.OrderBy(x => x.OrderIndex).ToList();

            Logging.TraceLeaveMethods();
            return loResultRoot;
        }

        /// <summary>
        /// Durchläuft alle Felder manueller Ausfüllung und gleicht
        /// den angegebene Kriterien ab.
        /// </summary>
        /// <param name="psWinUser">Windowsbenutzer, der gerade am Audit arbeitet</param>
        /// <param name="psTempPath">Temporärer Pfad</param>
        /// <param name="poSearchSettings">Gesetzte Optionen des Fragenfilters</param>
        /// <param name="liCurrentUserLevel">Benutzerrechte des aktuellen Benutzers</param>
        /// <returns></returns>
        public GroupJumpPoint GetSearchJumpPoints(string psTempPath, BaseSearchSettings poSearchSettings, string psWinUser, int liCurrentUserLevel)
        {
            Logging.TraceEnterMethods();
            // Uses the same three-group skeleton as the question search, but the loop below visits
            // every BaseItem, not only variables, and the settings may be any BaseSearchSettings.
            GroupJumpPoint loResultRoot = new GroupJumpPoint(null, poSearchSettings.GetSearchShortDescription(), "", GroupJumpPoint.GroupTypes.SearchRootGroup);
            GroupJumpPoint loClassRoot = new GroupJumpPoint(loResultRoot, "", "", GroupJumpPoint.GroupTypes.SearchClassGroup);
            loResultRoot.Childs.Add(loClassRoot);
            GroupJumpPoint loDocumentRoot = new GroupJumpPoint(loResultRoot, "", "", GroupJumpPoint.GroupTypes.SearchDocumentGroup);
            loResultRoot.Childs.Add(loDocumentRoot);
            GroupJumpPoint loDialogRoot = new GroupJumpPoint(loResultRoot, "", "", GroupJumpPoint.GroupTypes.SearchDialogGroup);
            loResultRoot.Childs.Add(loDialogRoot);

            int liMatchCount = 0;

            foreach (BaseItem loItem in DatastoreHandler.GetItems<BaseItem>())
            {
                bool lbDoIgnoreItem = false;
                // With ReduceVarsByPermission set, variables are checked against their own
                // permissions and screens against the permissions of the item behind their first
                // variable node. Screens with no variable nodes, and every other kind of item, are
                // not filtered here.
                if (poSearchSettings.ReduceVarsByPermission)
                {
                    // Permissioncheck der variablleen
                    if (loItem is BaseClassVariableItem)
                    {
                        // Keine Freigabe -> Frage wird übersprungen
                        if (!HasPermission(loItem.Permissions, psWinUser, liCurrentUserLevel))
                        {
                            lbDoIgnoreItem = true;
                        }
                    }
                    // Permissioncheck der Bildschirme
                    else if (loItem is ScreenItem)
                    {
                        ScreenItem loScreen = loItem as ScreenItem;
                        List<BaseClassVariableNode> loScreenVars = loScreen.DeclarationNode.GetChildNodesByType<BaseClassVariableNode>();
                        if (loScreenVars != null && loScreenVars.Count > 0)
                        {
                            // Only loScreenVars[0] is consulted, so a screen whose first variable
                            // is permitted passes even if later variables on it are not.
                            if (!HasPermission(loScreenVars[0].Item.Permissions, psWinUser, liCurrentUserLevel))
                            {
                                lbDoIgnoreItem = true;
                            }
                        }
                    }
                }


                // Root-Items der Bäume sollen nicht durchsucht werden.
                // Diese würden für jeden Text angezeigt, weil sie
                // Dummyelemente sind, die für die Markierung ganzer Bäume genutzt
                // werden können
                if (!lbDoIgnoreItem && !(loItem is BaseRootItem))
                {
                    // Suchergebnis wird aufgebaut, sofern nicht eine der obigen Bedingungen die Liste leert
                    string lsResultDetailString = "";
                    // A whole-item match adds jump points for all of the item's references and
                    // counts toward the limit.
                    if (poSearchSettings.Match(loItem, psTempPath, ref lsResultDetailString))
                    {
                        AddFindNodesForItem(loClassRoot, loDocumentRoot, loDialogRoot, loItem, lsResultDetailString, true);
                        liMatchCount++;
                    }
                    else
                    {
                        //Wenn das ganze Item nicht gesucht wird, auf Teilknoteneben suchen
                        foreach (BaseNode loNode in loItem.NodesRefHandler.References.Values)
                        {
                            // Otherwise, and only for a TextSearch, each referencing node is
                            // tested on its own and matching nodes are added one at a time. These
                            // node hits never raise liMatchCount, so they do not bring the loop
                            // nearer to MatchLimit. Other search kinds add nothing for an item
                            // whose Match failed.
                            if (poSearchSettings is TextSearch loTextSearchSettings)
                            {
                                // lsResultDetailString is a single variable shared by ref across
                                // Match and every node test for this item, so each call starts
                                // from whatever the previous call left in it.
                                if (loNode.CorrespondsSearchText(psTempPath, loTextSearchSettings.SearchText, loTextSearchSettings.SearchInItemKeys, loTextSearchSettings.SearchInTextProperties, ref lsResultDetailString))
                                {
                                    AddFindNode(loNode, loClassRoot, loDocumentRoot, loDialogRoot, lsResultDetailString, true);
                                }
                            }
                        }
                    }

                    // Uses the same > test as the question search: MatchLimit 0 still lets one
                    // whole-item match through before the loop stops.
                    if (liMatchCount > poSearchSettings.MatchLimit)
                    {
                        break;
                    }
                }

            }

            // Leere Gruppe löschen
            for (int i = loResultRoot.Childs.Count - 1; i >= 0; i--)
            {
                if (loResultRoot.Childs[i].Childs.Count == 0)
                {
                    loResultRoot.Childs.RemoveAt(i);
                }
            }

            loDocumentRoot.Childs = loDocumentRoot.Childs.OrderBy(x => x.OrderIndex).ToList();
            loClassRoot.Childs = loClassRoot.Childs.OrderBy(x => x.OrderIndex).ToList();
            loDialogRoot.Childs = loDialogRoot.Childs.OrderBy(x => x.OrderIndex).ToList();

            Logging.TraceLeaveMethods();
            return loResultRoot;
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Loads the named container file into a new, separate Container and returns that
        /// instance's archive records, leaving any container the caller already has open untouched.
        /// LoadContainerPartial receives its flags positionally; per the inline comment, the load
        /// is read-only so it does not lock the file against writers.
        /// </summary>
        public static List<AuditHandler.Archive.BaseArchiveRecord> AMGetArchiveRecordsFromFile(string psContainerName)
        {
            Container loTemp = new Container();

            //Load temporary container for readonly to prevent locking issues on write access
            loTemp.LoadContainerPartial(false, psContainerName, true, null, true, false, false, false, false);

            return loTemp.GetArchiveRecords();
        }

        /// <summary>
        /// Flattens the datastore into a list of archive records. Each item is checked for five
        /// independent kinds of content, so one item can contribute several records of different
        /// types, or none.
        /// </summary>
        public List<AuditHandler.Archive.BaseArchiveRecord> GetArchiveRecords()
        {
            List<BaseArchiveRecord> loResult = null;
            loResult = new List<BaseArchiveRecord>();
            foreach (BaseItem loItem in DatastoreHandler.GetItems<BaseItem>())
            {
                // Values
                if (loItem is BaseClassVariableItem)
                {
                    // Values come from every BaseClassVariableItem, subclasses included, because
                    // the test uses is; the display string is rendered against the item's
                    // DeclarationNode.
                    BaseClassVariableItem loVariableItem = (BaseClassVariableItem)loItem;
                    ArchiveValueRecord loRecord = new ArchiveValueRecord();
                    loRecord.Item = loVariableItem;
                    loRecord.ModifyDateTime = loVariableItem.ValueModifyDateTime;
                    loRecord.ModifyWinLogin = loVariableItem.ValueModifyWinLogin;
                    loRecord.Name = loVariableItem.Name;
                    loRecord.IsOptional = loVariableItem.IsOptional();
                    loRecord.IsAssigned = loVariableItem.IsAssigned;
                    loRecord.Value = loVariableItem.ValueDisplayString(loVariableItem.DeclarationNode);
                    loResult.Add(loRecord);
                }

                // adaptions
                if (loItem.GetType().Equals(typeof(AdaptionParagraphItem)))
                {
                    // The adaption test compares exact runtime types, so subclasses of
                    // AdaptionParagraphItem are not archived here, unlike the is test used for
                    // values.
                    ArchiveAdaptionNodeRecord loRecord = new ArchiveAdaptionNodeRecord();
                    loRecord.Item = loItem;
                    loRecord.ModifyDateTime = loItem.GetIndividualizationModifyDate();
                    loRecord.ModifyWinLogin = loItem.GetIndividualizationWinLogin();
                    loRecord.Adaptions = ((AdaptionParagraphItem)loItem).Adaptions;
                    loResult.Add(loRecord);
                }

                // Notes
                if (loItem.HasNote())
                {
                    // The note, adaption flag and external reference records each take the modify
                    // date and Windows login stored on the item for that kind of data, not the
                    // value's modification stamp.
                    ArchiveNoteRecord loRecord = new ArchiveNoteRecord();
                    loRecord.Item = loItem;
                    loRecord.ModifyDateTime = loItem.NoteModifyDateTime;
                    loRecord.ModifyWinLogin = loItem.NoteModifyWinLogin;
                    loRecord.Note = loItem.Note.Text;
                    loResult.Add(loRecord);
                }

                // Adaptionflags
                if (loItem.HasAdaptionFlags())
                {
                    ArchiveAdaptionFlagRecord loRecord = new ArchiveAdaptionFlagRecord();
                    loRecord.Item = loItem;
                    loRecord.ModifyDateTime = loItem.AdaptionFlagsModifyDateTime;
                    loRecord.ModifyWinLogin = loItem.AdaptionFlagsModifyWinLogin;
                    loRecord.HideInDocument = loItem.AdaptionFlags.HideInDocumentFlag;
                    loResult.Add(loRecord);
                }

                // ExternalReferences
                if (loItem.HasExternalReferences())
                {
                    // Produces one record per external reference, all sharing the item's single
                    // external-references modify date and login; an item with three references
                    // yields three records.
                    foreach (UserReference loExRef in loItem.ExternalReferences.References)
                    {
                        ArchiveExternalReferenceRecord loRecord = new ArchiveExternalReferenceRecord();
                        loRecord.Item = loItem;
                        loRecord.ModifyDateTime = loItem.ExternalReferencesModifyDateTime;
                        loRecord.ModifyWinLogin = loItem.ExternalReferencesModifyWinLogin;
                        loRecord.URL = loExRef.ReferenceString;
                        loRecord.Name = loExRef.Name;
                        loResult.Add(loRecord);

                    }
                }
            }

            // The list is created before the loop, so a datastore with no items yields an empty
            // list rather than null.
            return loResult;
        }

        #endregion
    }
}
