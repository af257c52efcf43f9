using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using NLog;
using AuditData.TreeNodes.Branches;
using ValbeTo;
using AuditData.Handler.JumpPoints;
using AuditData.Serializer;
using AuditData.TreeNodes;


namespace AuditData.Handler
{
    [Serializable()]
    public sealed class Datastore
    {
        /// <summary>
        /// Default file version written into new stores; a restored store carries the value it was
        /// saved with.
        /// </summary>
        private const double dXMLVERSION = 1.0;

        private static Logger moLogger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// True - Der Datastore ist eine Stufe vor dem Endziel. Er darf also nur als Kopiervorlage für ein neues Datastore verwendet werden
        /// </summary>
        public bool IsCopySource;

        /// <summary>
        /// Items are kept sorted by key, so every enumeration of the store runs in Guid order.
        /// </summary>
        private SerializableSortedList<Guid, BaseItem> _ItemsCollection = new SerializableSortedList<Guid, BaseItem>();
        private double _Version = dXMLVERSION;


        /// <summary>
        /// Creates a new instance of the Datastore class.
        /// </summary>
        public Datastore()
        {
        }

        /// <summary>
        /// Gibt den DatastoreItem anhand des Keys zurück
        /// </summary>
        public BaseItem GetItemByKey(Guid poKey)
        {
            ValbeTo.Logging.TraceEnterMethods();
            BaseItem loItem;

            loItem = null;
            // TryGetValue leaves the out value at default when the key is missing, so null is
            // returned for unknown keys.
            this.ItemsCollection.TryGetValue(poKey, out loItem);

            ValbeTo.Logging.TraceLeaveMethods();

            return loItem;
        }

        /// <summary>
        /// Gibt alle Items als List zurück
        /// </summary>
        public List<BaseItem> GetItems()
        {
            ValbeTo.Logging.TraceEnterMethods();
            List<BaseItem> loList;

            // A copy of the values in key order; adding or removing through the list does not
            // affect the store.
            loList = this.ItemsCollection.Values.ToList();

            ValbeTo.Logging.TraceLeaveMethods();

            return loList;
        }

        /// <summary>
        /// Gibt alle Items der angebenen Type als Liste des Generics zurück
        /// </summary>
        public List<T> GetItems<T>() where T : BaseItem
        {
            ValbeTo.Logging.TraceEnterMethods();
            List<T> loList;

            // Only items assignable to T are returned; the list is a new copy, so changing it does
            // not change the store.
            loList = new List<T>(this.ItemsCollection.Values.OfType<T>());

            ValbeTo.Logging.TraceLeaveMethods();

            return loList;
        }

        /// <summary>
        /// Gibt den ersten DatastoreItem zurück, welches dem Namen entspricht
        /// </summary>
        public BaseItem GetItemByName(string psItemName)
        {
            ValbeTo.Logging.TraceEnterMethods();
            BaseItem loItem;

            loItem = null;

            // The scan follows key order, so "first" means the item with the lowest Guid, not the
            // first one added.
            foreach (KeyValuePair<Guid, BaseItem> loItemPair in this.ItemsCollection)
            {
                // Null names compare like empty strings, so a null search name matches the first
                // item with a null or empty name.
                if ((loItemPair.Value.Name ?? "") == (psItemName ?? ""))
                {
                    loItem = loItemPair.Value;
                    break;
                }
            }

            ValbeTo.Logging.TraceLeaveMethods();

            return loItem;
        }

        /// <summary>
        /// Gibt den ersten DatastoreItem zurück, welches dem Namen und dem angegebenen Item-Typ entspricht
        /// </summary>
        public BaseItem GetItemByName<T>(string psValueName) where T : BaseItem
        {
            ValbeTo.Logging.TraceEnterMethods();
            BaseItem loItem;

            loItem = null;

            foreach (KeyValuePair<Guid, BaseItem> loItemPair in this.ItemsCollection)
            {
                // Both conditions must hold; a same-named item of another type is skipped and the
                // search continues.
                if ((loItemPair.Value.Name ?? "") == (psValueName ?? "") && loItemPair.Value is T)
                {
                    loItem = loItemPair.Value;
                    break;
                }
            }

            ValbeTo.Logging.TraceLeaveMethods();

            return loItem;
        }

        /// <summary>
        /// Ersetzt ein existierendes Item. Dabei wird Der Datastore und der Key des poItems verwendet 
        /// um das bereits im Datastore vorhandene Item zu überschreiben. Es dürfen auf dem neuen 
        /// Item noch keine Nodes verbunden sein, da diese erst beim überschreiben hinzugefüt werden!
        /// (also AdaptionNodes, DocumentElementNodes, ClassElementNodes, ParameterElementNodes,
        /// NoteNodes)
        /// </summary>
        public BaseItem ReplaceExistingItem(BaseItem poItem)
        {
            // An empty key can never match a stored item, so it is rejected before the lookup.
            if (poItem.Key.Equals(Guid.Empty))
            {
                throw new Exception("Item ohne Key kann nicht ersetzt werden. Verwenden Sie CreatNewItem um neue Items anzulegen.");
            }

            if (!this.KeyExists(poItem.Key))
            {
                throw new Exception("Item mit dem Key '" + poItem.Key.ToString() + "' existiert nicht und kann nicht ersetzt werden!");                
            }

            // A new item that already has nodes would end up with its own nodes plus the relinked
            // ones from the old item.
            if (poItem.NodesRefCount > 0)
            {
                throw new Exception("Es dürfen keine Nodes auf dem neuen Item verbunden sein!");
            }

            BaseItem loOldItem = this.GetItemByKey(poItem.Key);

            // The new item takes the old item's slot before the old references are moved, so
            // lookups by this key already return the new item while the nodes are relinked.
            this.ItemsCollection[poItem.Key] = poItem;

            // Adaption-Nodes verlinken:
            foreach (BaseNode loADNodeToLink in loOldItem.NodesRefHandler.References.Values)
            {
                // ADNode dem neuen Item zuordnen:
                loADNodeToLink.RelinkItem(poItem);
                // Registration is done here rather than by the caller, which is why the new item
                // must come in with no node references.
                poItem.AddNodeReference(loADNodeToLink, false);
            }

            // ADDeclarationNode des alten Items dem Neuen zuordnen. Sofern vorhanden:
            poItem.DeclarationNode = loOldItem.DeclarationNode;

            return poItem;
        }


        /// <summary>
        /// Fügt ein zu diesem Datastore gehöriges (oder erfolgreich transformiertes)  Item dem 
        /// Datastore hinzu. kann verwendet werden, um aus einem anderen Datastore 
        /// hinzuzufügen
        /// </summary>        
        public BaseItem IntegrateNewItem(BaseItem poItem)
        {
            if (poItem.Key.Equals(Guid.Empty))
            {
                throw new Exception("Item ohne Key kann nicht importiert werden. Verwenden Sie CreatNewItem für diesen Fall.");
            }

            // This check throws a descriptive message; without it the collection's Add would also
            // throw, but with a generic duplicate-key error.
            if (this.KeyExists(poItem.Key))
            {
                throw new Exception("Item mit dem Key '" + poItem.Key.ToString() + "' existiert bereits!");
            }

            // The owner is set before AddItem because AddItem refuses items whose Datastore is
            // null.
            poItem.Datastore = this;
            this.AddItem(poItem);

            return poItem;
        }           

        /// <summary>
        /// Erstellt ein neues Item des gewünschen Types und fügt es dem Datastore an
        /// </summary>
        public BaseItem CreateNewItem(Type poItemType)
        {
            BaseItem loItem;

            // The type must derive from BaseItem and have a public parameterless constructor, or
            // the creation or cast throws.
            loItem = (BaseItem)Activator.CreateInstance(poItemType);
            // A fresh Guid is never empty, so AddItem's key check always passes on this path.
            loItem.Key = Guid.NewGuid();
            loItem.Datastore = this;

            this.AddItem(loItem);

            return loItem;
        }

        /// <summary>
        /// Erstellt ein neues Item des gewünschen Types mit bestimmten Key und fügt es dem Datastore an
        /// </summary>
        public BaseItem CreateNewItem(Type poItemType, Guid poKey)
        {
            BaseItem loItem;

            loItem = (BaseItem)Activator.CreateInstance(poItemType);
            // The caller's key is taken as is: an empty key makes AddItem throw, and a key already
            // in use makes the collection's Add throw.
            loItem.Key = poKey;
            loItem.Datastore = this;

            this.AddItem(loItem);

            return loItem;
        }

        /// <summary>
        /// Erstellt einen Item-Referenz-Handler
        /// </summary>
        internal ItemRefHandler CreateItemRefHandlerByKey(Guid poKey)
        {
            ValbeTo.Logging.TraceEnterMethods();
            ItemRefHandler loHandler;
            BaseItem loItem;

            // Returns null when the key is unknown, so callers must handle a missing handler.
            loHandler = null;
            loItem = this.GetItemByKey(poKey);

            if (loItem != null)
            {
                loHandler = new ItemRefHandler();
                // The handler holds the key together with the item found at the time of the call.
                loHandler.Reference = new KeyValuePair<Guid, BaseItem>(poKey, loItem);
            }

            ValbeTo.Logging.TraceLeaveMethods();

            return loHandler;
        }

        /// <summary>
        /// Stellt den Datastore anhand eines XML-Stringinhalts wieder her
        /// </summary>
        public Datastore RestoreFromXML(ref string psrXmlContent)
        {
            ValbeTo.Logging.TraceEnterMethods();
            Datastore loResultStore;
            loResultStore = null;

            //Objekt einlesen
            loResultStore = (Datastore)XMLFunctions.StringToObject(psrXmlContent, typeof(Datastore));

            // Datastor setzen
            foreach (BaseItem loItem in loResultStore.GetItems())
            {
                loItem.Datastore = loResultStore;
            }

            ValbeTo.Logging.TraceLeaveMethods();

            return loResultStore;
        }

        /// <summary>
        /// Stellt den Datastore anhand eines geöffneten Filestreams wieder her
        /// </summary>
        public Datastore RestoreFromStream(StreamReader poStream)
        {
            ValbeTo.Logging.TraceEnterMethods();
            Datastore loResultStore;

            //Objekt einlesen
            loResultStore = (Datastore)XMLFunctions.StreamToObject(poStream, typeof(Datastore));

            // Datastor setzen
            foreach (BaseItem loItem in loResultStore.GetItems())
            {
                loItem.Datastore = loResultStore;
            }

            ValbeTo.Logging.TraceLeaveMethods();

            return loResultStore;
        }

        /// <summary>
        /// Stellt den geölten Datastore Objekt wieder her.
        /// </summary>
        public Datastore RestoreFromObject(Datastore poObj)
        {
            ValbeTo.Logging.TraceEnterMethods();

            // Datastor setzen
            foreach (BaseItem loItem in poObj.GetItems())
            {
                loItem.Datastore = poObj;
            }

            ValbeTo.Logging.TraceLeaveMethods();

            return poObj;
        }

        /// <summary>
        /// Fügt ein DatastoreItem neu an. Erfordert, dass Datastore und Key im DatastoreItem eingetragen sind.
        /// Falls der Key bereits existieren sollte, wird ein Error geworfen.
        /// </summary>
        public bool AddItem(BaseItem poItem)
        {
            ValbeTo.Logging.TraceEnterMethods();

            if (poItem.Key.Equals(Guid.Empty))
            {
                throw new Exception("Item-Key nicht gesetzt!");
            }
            if (poItem.Datastore == null)
            {
                throw new Exception("Datastore im Item nicht gesetzt!");
            }            

            // DatastoreItem hinzufügen, falls der Key bereits existiert,
            // wird eine Exception geworfen.
            this.ItemsCollection.Add(poItem.Key, poItem);

            ValbeTo.Logging.TraceLeaveMethods();

            // Always true; every failure is reported by an exception instead.
            return true;
        }

        /// <summary>
        /// Remove The Datastoreitem from this datastore by key.
        /// </summary>
        public void RemoveItemByKey(Guid poKey)
        {
            ValbeTo.Logging.TraceEnterMethods();
            BaseItem loItem;

            loItem = this.GetItemByKey(poKey);
            if (loItem != null)
            {
                // Tree nodes referencing the item are detached first, so no node is left pointing
                // at an item that is no longer stored.
                RemoveItemRefNodes(loItem);

                // The parameter tree is only taken apart once no node references the item any
                // more.
                if (loItem.NodesRefCount == 0 && loItem is BaseClassFunctionItem)
                {
                    BaseClassFunctionItem loCfg = (BaseClassFunctionItem)loItem;
                    if (loCfg.ParameterTreeHandler != null)
                    {
                        // Each parameter node is removed from its item's reference list by its own
                        // key before its reference handler is dropped, so the item no longer lists
                        // it.
                        foreach (BaseNode item in loCfg.ParameterTreeHandler.RootNode.Nodes)
                        {
                            if (item.Item != null)
                            {
                                item.Item.NodesRefHandler.References.Remove(item.Key);
                            }
                            item.RemoveItemRefHandler();
                        }
                    }
                }

                // An unknown key is ignored; nothing is thrown.
                this.ItemsCollection.Remove(poKey);
            }
            ValbeTo.Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// removes any Treenode that references the given item
        /// </summary>
        /// <param name="poItem"></param>
        private void RemoveItemRefNodes(BaseItem poItem)
        {
            ValbeTo.Logging.TraceEnterMethods();

            // The reference list is copied first because RemoveItemRefHandler may change the list
            // while it is being walked.
            foreach (var loRefNode in poItem.NodesRefHandler.References.ToList())
            {
                loRefNode.Value.RemoveItemRefHandler();
            }

            ValbeTo.Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Delete all items in this datastore
        /// </summary>
        public void ClearDatastore()
        {
            ValbeTo.Logging.TraceEnterMethods();

            // The loop runs over the collection's values before the collection is cleared;
            // clearing inside the loop would break the enumeration.
            foreach (BaseItem loItem in _ItemsCollection.Values)
            {
                // Parameter-Tree wird nicht wie normal über den Dispose des ItemHandlers gelöscht, da die Nodes auch von anderen ClassItems auf dem Handler referenziert werden 
                // (Table-Parameter besitzen einige ItemHandler-Nodes.
                if (loItem is BaseClassFunctionItem)
                {
                    BaseClassFunctionItem loCfg = (BaseClassFunctionItem)loItem;
                    if (loCfg.ParameterTreeHandler != null)
                    {
                        loCfg.ParameterTreeHandler.ClearTree();
                    }
                }
                
                // The list is emptied before the handler is set to null, so other holders of the
                // same handler also see it empty.
                loItem.NodesRefHandler.References.Clear();
                // After this, items of a cleared store have no NodesRefHandler; code that still
                // holds such an item must not walk its references.
                loItem.NodesRefHandler = null;
            }

            _ItemsCollection.Clear();

            ValbeTo.Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Prueft ob ein Key existiert
        /// </summary>
        public bool KeyExists(Guid poKey)
        {
            ValbeTo.Logging.TraceEnterMethods();
            bool lbResult;

            lbResult = this.ItemsCollection.ContainsKey(poKey);

            ValbeTo.Logging.TraceLeaveMethods();

            return lbResult;
        }

        #region "Properties"

        /// <summary>
        /// Returns or sets the datastore xml (file)version.
        /// </summary>         
        public double Version
        {
            get
            {
                return this._Version;
            }
            set
            {
                this._Version = value;
            }
        }

        /// <summary>
        /// Returns or sets the ItemsCollection.
        /// </summary>
        public SerializableSortedList<Guid, BaseItem> ItemsCollection
        {
            get
            {
                return this._ItemsCollection;
            }
            set
            {
                this._ItemsCollection = value;
            }
        }
        #endregion

        #region "Create Node JumpPoints"
        /// <summary>
        /// Fügt - je nach TreeRootNode - die entsprechende Node zur ConfigData-NoteJumpPoint-
        /// Gruppe anhand der im loADNodeToAdd übergebenen TreeRootNode hinzu
        /// </summary>        
        private void AddNoteNode(BaseNode loADNodeToAdd, GroupJumpPoint loClassRoot, GroupJumpPoint loDocumentRoot, GroupJumpPoint loDialogRoot, string psDetailText)
        {
            ValbeTo.Logging.TraceEnterMethods();

            string lsDetailText;
            lsDetailText = psDetailText;
            // Detail text longer than 200 characters is cut to 200 and "..." is added, giving at
            // most 203 characters; a null text throws here.
            if (psDetailText.Length > 200)
            {
                lsDetailText = psDetailText.Substring(0, 200) + "...";
            }

            // The target group is chosen by the kind of tree root the node's parent belongs to;
            // the parent must not be null.
            if (loADNodeToAdd.ParentNode.RootNode is ClassTreeRootNode)
            {
                // FlatTreeOrder is passed on as the order index used to sort each group
                // afterwards.
                TreeJumpPoint loJumpPnt = new TreeJumpPoint(loClassRoot,
                                                            loADNodeToAdd.Item.Name,
                                                            lsDetailText,
                                                            loADNodeToAdd,
                                                            TreeJumpPoint.TargetTreeTypes.ClassTree,
                                                            loADNodeToAdd.FlatTreeOrder);
                loClassRoot.Childs.Add(loJumpPnt);
            }
            else if (loADNodeToAdd.ParentNode.RootNode is DocumentTreeRootNode)
            {
                TreeJumpPoint loJumpPnt = new TreeJumpPoint(loDocumentRoot,
                                                            loADNodeToAdd.Item.Name,
                                                            lsDetailText,
                                                            loADNodeToAdd,
                                                            TreeJumpPoint.TargetTreeTypes.DocumentTree,
                                                            loADNodeToAdd.FlatTreeOrder);
                loDocumentRoot.Childs.Add(loJumpPnt);
            }
            else if (loADNodeToAdd.ParentNode.RootNode is DialogTreeRootNode)
            {
                TreeJumpPoint loJumpPnt = new TreeJumpPoint(loDialogRoot,
                                                            loADNodeToAdd.Item.Name,
                                                            lsDetailText,
                                                            loADNodeToAdd,
                                                            TreeJumpPoint.TargetTreeTypes.DialogTree,
                                                            loADNodeToAdd.FlatTreeOrder);
                loDialogRoot.Childs.Add(loJumpPnt);
            }
            else if (loADNodeToAdd.ParentNode.RootNode is ParameterTreeRootNode)
            {
                // Note auf einem ParameterItem
            }
            else
            {
                // Unbekannte RootNode:
                throw new Exception("Unbekannte RootNode gesetzt!");
            }
            ValbeTo.Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Fügt - je nach TreeRootNode - die entsprechende Node zur ConfigData-JumpPoint-
        /// Gruppe anhand der im loADNodeToAdd übergebenen TreeRootNode hinzu
        /// </summary>
        private void AddAdaptionNode(BaseNode loADNodeToAdd, GroupJumpPoint loClassRoot, GroupJumpPoint loDocumentRoot, GroupJumpPoint loDialogRoot, string psDetailText)
        {
            ValbeTo.Logging.TraceEnterMethods();

            string lsDetailText;
            lsDetailText = psDetailText;
            // Same 200-character limit as for notes: 250 characters become 200 plus "...".
            if (psDetailText.Length > 200)
            {
                lsDetailText = psDetailText.Substring(0, 200) + "...";
            }

            if (loADNodeToAdd.ParentNode.RootNode is ClassTreeRootNode)
            {
                TreeJumpPoint loJumpPnt = new TreeJumpPoint(loClassRoot,
                                                            loADNodeToAdd.Item.Name,
                                                            lsDetailText,
                                                            loADNodeToAdd,
                                                            TreeJumpPoint.TargetTreeTypes.ClassTree,
                                                            loADNodeToAdd.FlatTreeOrder);
                loClassRoot.Childs.Add(loJumpPnt);
            }
            else if (loADNodeToAdd.ParentNode.RootNode is DocumentTreeRootNode)
            {
                TreeJumpPoint loJumpPnt = new TreeJumpPoint(loDocumentRoot,
                                                            loADNodeToAdd.Item.Name,
                                                            lsDetailText,
                                                            loADNodeToAdd,
                                                            TreeJumpPoint.TargetTreeTypes.DocumentTree,
                                                            loADNodeToAdd.FlatTreeOrder);
                loDocumentRoot.Childs.Add(loJumpPnt);
            }
            else if (loADNodeToAdd.ParentNode.RootNode is DialogTreeRootNode)
            {
                TreeJumpPoint loJumpPnt = new TreeJumpPoint(loDialogRoot,
                                                            loADNodeToAdd.Item.Name,
                                                            lsDetailText,
                                                            loADNodeToAdd,
                                                            TreeJumpPoint.TargetTreeTypes.DialogTree,
                                                            loADNodeToAdd.FlatTreeOrder);
                loDialogRoot.Childs.Add(loJumpPnt);
            }
            else if (loADNodeToAdd.ParentNode.RootNode is ParameterTreeRootNode)
            {
                // Note auf einem ParameterItem
            }
            else
            {
                // Unbekannte RootNode:
                throw new Exception("Unbekannte RootNode gesetzt!");
            }

            ValbeTo.Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Fügt - je nach TreeRootNode - die entsprechende Node zur ConfigData-JumpPoint-
        /// Gruppe anhand der im loADNodeToAdd übergebenen TreeRootNode hinzu
        /// </summary>
        private void AddFlagsNode(BaseNode loADNodeToAdd, GroupJumpPoint loClassRoot, GroupJumpPoint loDocumentRoot, GroupJumpPoint loDialogRoot, string psDetailText)
        {
            ValbeTo.Logging.TraceEnterMethods();

            string lsDetailText;
            lsDetailText = psDetailText;
            // Same 200-character limit as for notes.
            if (psDetailText.Length > 200)
            {
                lsDetailText = psDetailText.Substring(0, 200) + "...";
            }

            if (loADNodeToAdd.ParentNode.RootNode is ClassTreeRootNode)
            {
                TreeJumpPoint loJumpPnt = new TreeJumpPoint(loClassRoot,
                                                            loADNodeToAdd.Item.Name,
                                                            lsDetailText,
                                                            loADNodeToAdd,
                                                            TreeJumpPoint.TargetTreeTypes.ClassTree,
                                                            loADNodeToAdd.FlatTreeOrder);
                loClassRoot.Childs.Add(loJumpPnt);
            }
            else if (loADNodeToAdd.ParentNode.RootNode is DocumentTreeRootNode)
            {
                TreeJumpPoint loJumpPnt = new TreeJumpPoint(loDocumentRoot,
                                                            loADNodeToAdd.Item.Name,
                                                            lsDetailText,
                                                            loADNodeToAdd,
                                                            TreeJumpPoint.TargetTreeTypes.DocumentTree,
                                                            loADNodeToAdd.FlatTreeOrder);
                loDocumentRoot.Childs.Add(loJumpPnt);
            }
            else if (loADNodeToAdd.ParentNode.RootNode is DialogTreeRootNode)
            {
                TreeJumpPoint loJumpPnt = new TreeJumpPoint(loDialogRoot,
                                                            loADNodeToAdd.Item.Name,
                                                            lsDetailText,
                                                            loADNodeToAdd,
                                                            TreeJumpPoint.TargetTreeTypes.DialogTree,
                                                            loADNodeToAdd.FlatTreeOrder);
                loDialogRoot.Childs.Add(loJumpPnt);
            }
            else if (loADNodeToAdd.ParentNode.RootNode is ParameterTreeRootNode)
            {
                // Note auf einem ParameterItem
            }
            else
            {
                // Unbekannte RootNode:
                throw new Exception("Unbekannte RootNode gesetzt!");
            }

            ValbeTo.Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Fügt - je nach TreeRootNode - die entsprechende Node zur ConfigData-JumpPoint-
        /// Gruppe anhand der im loADNodeToAdd übergebenen TreeRootNode hinzu
        /// </summary>
        private void AddExternalReferenceNode(BaseNode loADNodeToAdd, UserReference poReference,
           GroupJumpPoint loClassRoot, GroupJumpPoint loDocumentRoot, GroupJumpPoint loDialogRoot)
        {
            ValbeTo.Logging.TraceEnterMethods();
            // The reference string itself is used as detail text and is not shortened.
            if (loADNodeToAdd.ParentNode.RootNode is ClassTreeRootNode)
            {
            
                ExternalReferenceJumpPoint loJumpPnt = new ExternalReferenceJumpPoint(loClassRoot,
                                                            loADNodeToAdd.Item.Name,
                                                            poReference.ReferenceString,
                                                            loADNodeToAdd,
                                                            TreeJumpPoint.TargetTreeTypes.ClassTree,
                                                            poReference,
                                                            loADNodeToAdd.FlatTreeOrder);
                loClassRoot.Childs.Add(loJumpPnt);
            }
            else if (loADNodeToAdd.ParentNode.RootNode is DocumentTreeRootNode)
            {
                ExternalReferenceJumpPoint loJumpPnt = new ExternalReferenceJumpPoint(loDocumentRoot,
                                                            loADNodeToAdd.Item.Name,
                                                            poReference.ReferenceString,
                                                            loADNodeToAdd,
                                                            TreeJumpPoint.TargetTreeTypes.DocumentTree,
                                                            poReference,
                                                            loADNodeToAdd.FlatTreeOrder);
                loDocumentRoot.Childs.Add(loJumpPnt);
            }
            else if (loADNodeToAdd.ParentNode.RootNode is DialogTreeRootNode)
            {
                ExternalReferenceJumpPoint loJumpPnt = new ExternalReferenceJumpPoint(loDialogRoot,
                                                            loADNodeToAdd.Item.Name,
                                                            poReference.ReferenceString,
                                                            loADNodeToAdd,
                                                            TreeJumpPoint.TargetTreeTypes.DialogTree,
                                                            poReference,
                                                            loADNodeToAdd.FlatTreeOrder);
                loDialogRoot.Childs.Add(loJumpPnt);
            }
            else if (loADNodeToAdd.ParentNode.RootNode is ParameterTreeRootNode)
            {
                // nicht existent, die externen Referenzen sind ausschließlich an Funktionen gebunden
                // (Funktionsreferenzen und Tabellenreferenzen).
                // die Parameter besitzen keine eigene externe Referenz
            }
            else
            {
                // Unbekannte RootNode:
                throw new Exception("Unbekannte RootNode gesetzt!");
            }

            ValbeTo.Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Fügt die Node(s) des übergebenen JumpPoint-Gruppenrootelements poClassRoot mit der ConfigData hinzu,
        /// Die huzuzufügende Node kriegt den psDetailText in der TreeJumpPoint zugewiesen
        /// </summary>
        private void AddNoteNodesForItem(GroupJumpPoint poClassRoot, GroupJumpPoint poDocumentRoot, GroupJumpPoint poDialogRoot, BaseItem poItem, string psDetailText)
        {
            ValbeTo.Logging.TraceEnterMethods();

            string lsDetailText;
            lsDetailText = psDetailText;

            //Jeden Referenz-Node des übergebenen Items mit dem JumpPoint-Gruppenrootelement poClassRoot verknüpfen:
            foreach (BaseNode loADNodeToAdd in poItem.NodesRefHandler.References.Values)
            {
                AddNoteNode(loADNodeToAdd, poClassRoot, poDocumentRoot, poDialogRoot, lsDetailText);
            }

            ValbeTo.Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Fügt die Node(s) des übergebenen JumpPoint-Gruppenrootelements poClassRoot mit der ConfigData hinzu.
        /// Der Detail-Text, welcher die gesetzte FlagsMap-Einstellung beschreibt, wird von dieser Funktion aus der
        /// Item-AdaptionFlags ausgelesen.
        /// </summary>        
        private void AddAdaptionNodesForItem(GroupJumpPoint poClassRoot, GroupJumpPoint poDocumentRoot, GroupJumpPoint poDialogRoot, BaseItem poItem)
        {
            ValbeTo.Logging.TraceEnterMethods();

            // Jeder Referenz-Node des übergebenen Items mit dem JumpPoint-Gruppenrootelement poClassRoot verknüpfen:
            foreach (BaseNode loADNodeToAdd in poItem.NodesRefHandler.References.Values)
            {
                if (loADNodeToAdd.Item is AdaptionParagraphItem
                    && !((AdaptionParagraphItem)poItem).DeletedState)
                {
                    // Verteilung der sonstigen FlagCheckboxStates zusammenstellen:
                    // Deklarationstext:
                    string lsDetailText = "Benutzerdefinierter Text";

                    //Prüfen ob Item eine Deklaration besitzt (nur im FlagMap-Tree sind AdaptionLevels vorhanden, welche kein DeclarationNode brauchen!:
                    if (poItem.DeclarationNode != null)
                    {
                        // The display text is cropped by TextCrop with the arguments 500 and 5
                        // before AddAdaptionNode shortens it further to 200 characters.
                        lsDetailText = StringFunctions.TextCrop(((AdaptionParagraphNode)poItem.DeclarationNode).GetAdaptionDisplayText(), 500, 5, false);
                    }
                    AddAdaptionNode(loADNodeToAdd, poClassRoot, poDocumentRoot, poDialogRoot, lsDetailText);
                }
            }


            ValbeTo.Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Fügt die Node(s) des übergebenen JumpPoint-Gruppenrootelements poClassRoot mit der ConfigData hinzu.
        /// Der Detail-Text, welcher die gesetzte FlagsMap-Einstellung beschreibt, wird von dieser Funktion aus der
        /// Item-AdaptionFlags ausgelesen.
        /// </summary>      
        private void AddFlagsNodesForItem(GroupJumpPoint poClassRoot, GroupJumpPoint poDocumentRoot, GroupJumpPoint poDialogRoot, BaseItem poItem)
        {
            ValbeTo.Logging.TraceEnterMethods();

            // Jeder Referenz-Node des übergebenen Items mit dem JumpPoint-Gruppenrootelement poClassRoot verknüpfen:
            foreach (BaseNode loADNodeToAdd in poItem.NodesRefHandler.References.Values)
            {
                // The flags are only read after HasAdaptionFlags confirms they exist.
                if (loADNodeToAdd.Item.HasAdaptionFlags())
                {
                    // Only nodes whose item is hidden in the document are listed; other flags are
                    // ignored.
                    if (loADNodeToAdd.Item.AdaptionFlags.HideInDocumentFlag)
                    {
                        // Verteilung der Ausblendungen zusammenstellen:
                        string lsDetailText = "Im Dokument ausblenden";

                        AddFlagsNode(loADNodeToAdd, poClassRoot, poDocumentRoot, poDialogRoot, lsDetailText);
                    }
                }
            }

            ValbeTo.Logging.TraceLeaveMethods();
        }

        /// <summary>
        /// Fügt die Node(s) des übergebenen JumpPoint-Gruppenrootelements poClassRoot mit der ConfigData hinzu.
        /// </summary>       

        private void AddExternalReferencesNodesForItem(GroupJumpPoint poClassRoot, GroupJumpPoint poDocumentRoot, GroupJumpPoint poDialogRoot, BaseItem poItem)
        {
            ValbeTo.Logging.TraceEnterMethods();

            // Jeder Referenz-Node des übergebenen Items mit dem JumpPoint-Gruppenrootelement poClassRoot verknüpfen:
            foreach (BaseNode loADNodeToAdd in poItem.NodesRefHandler.References.Values)
            {
                // One jump point is added per node and per reference, so two references on an item
                // seen in two trees give four entries.
                if (loADNodeToAdd.Item.HasExternalReferences())
                {
                    foreach (UserReference loReference in loADNodeToAdd.Item.ExternalReferences.References)
                    {
                        AddExternalReferenceNode(loADNodeToAdd, loReference, poClassRoot, poDocumentRoot, poDialogRoot);
                    }
                }
            }
            ValbeTo.Logging.TraceLeaveMethods();
        }
        #endregion

        /// <summary>
        /// Erstellt die Jump-Point-Gliederung nach DataItem-Notes:
        /// </summary> 
        public GroupJumpPoint GetNoteJumpPoints(string psTempPath)
        {
            ValbeTo.Logging.TraceEnterMethods();

            // Hauptbaum:
            GroupJumpPoint loResultGroup = new GroupJumpPoint(null, "Notizen", "", GroupJumpPoint.GroupTypes.NotesRootGroup);

            // Subbäume je nach Element:
            GroupJumpPoint loClassRoot = new GroupJumpPoint(loResultGroup, "Datenstruktur", "", GroupJumpPoint.GroupTypes.SearchClassGroup);
            loResultGroup.Childs.Add(loClassRoot);

            GroupJumpPoint loDocumentRoot = new GroupJumpPoint(loResultGroup, "Dokumentstruktur", "", GroupJumpPoint.GroupTypes.SearchDocumentGroup);
            loResultGroup.Childs.Add(loDocumentRoot);

            GroupJumpPoint loDialogRoot = new GroupJumpPoint(loResultGroup, "Erfassungsstruktur", "", GroupJumpPoint.GroupTypes.SearchDialogGroup);
            loResultGroup.Childs.Add(loDialogRoot);

            // Only items with a note contribute entries.
            foreach (BaseItem loItem in this.GetItems<BaseItem>())
            {
                //Node mit Notiz?
                if (loItem.HasNote())
                {
                    // Ja, entsprechenden Node hinzufügen:
                    AddNoteNodesForItem(loClassRoot, loDocumentRoot, loDialogRoot, loItem, loItem.Note.Text);
                    
                }
            }

            // Sätze ohne Nodes entfernen
            for (int i = loResultGroup.Childs.Count - 1; i >= 0; i--)
            {
                // A group without entries is dropped from the result, but the local group
                // variables below still refer to it and are sorted anyway.
                if (loResultGroup.Childs[i].Childs.Count == 0)
                {
                    loResultGroup.Childs.RemoveAt(i);
                }
            }

            // Sorting by OrderIndex puts entries in tree order regardless of the key order in
            // which items were visited.
            loDocumentRoot.Childs = loDocumentRoot.Childs.OrderBy(x=> x.OrderIndex).ToList();
            loClassRoot.Childs =    loClassRoot.Childs.OrderBy(x=> x.OrderIndex).ToList();
            loDialogRoot.Childs =   loDialogRoot.Childs.OrderBy(x=> x.OrderIndex).ToList();

            ValbeTo.Logging.TraceLeaveMethods();

            return loResultGroup;
        }

        /// <summary>
        /// Erstellt die Jump-Point-Gliederung nach DataItem-Abschnitte (Adaption):
        /// </summary>
        public GroupJumpPoint GetAdaptionJumpPoints(string psTempPath)
        {
            ValbeTo.Logging.TraceEnterMethods();

            // Hauptbaum:
            GroupJumpPoint loResultGroup = new GroupJumpPoint(null, "Abschnitte", "", GroupJumpPoint.GroupTypes.AdaptionRootGroup);

            // Subbäume je nach Element:
            GroupJumpPoint loClassRoot = new GroupJumpPoint(loResultGroup, "Datenstruktur", "", GroupJumpPoint.GroupTypes.SearchClassGroup);
            loResultGroup.Childs.Add(loClassRoot);

            GroupJumpPoint loDocumentRoot = new GroupJumpPoint(loResultGroup, "Dokumentstruktur", "", GroupJumpPoint.GroupTypes.SearchDocumentGroup);
            loResultGroup.Childs.Add(loDocumentRoot);

            GroupJumpPoint loDialogRoot = new GroupJumpPoint(loResultGroup, "Erfassungsstruktur", "", GroupJumpPoint.GroupTypes.SearchDialogGroup);
            loResultGroup.Childs.Add(loDialogRoot);

            // Every item is visited; the method called decides which of its nodes become entries.
            foreach (BaseItem loItem in this.GetItems())
            {
                AddAdaptionNodesForItem(loClassRoot, loDocumentRoot, loDialogRoot, loItem);
            }

            // Sätze ohne Nodes entfernen
            for (int i = loResultGroup.Childs.Count - 1; i >= 0; i--)
            {
                if (loResultGroup.Childs[i].Childs.Count == 0)
                {
                    loResultGroup.Childs.RemoveAt(i);
                }
            }

            loDocumentRoot.Childs = loDocumentRoot.Childs.OrderBy(x => x.OrderIndex).ToList();

            ValbeTo.Logging.TraceLeaveMethods();

            return loResultGroup;
        }

        /// <summary>
        /// Erstellt die Jump-Point-Gliederung nach DataItem-Ausblendungen (Flags):
        /// </summary>
        public GroupJumpPoint GetFlagsJumpPoints(string psTempPath)
        {
            ValbeTo.Logging.TraceEnterMethods();

            // Hauptbaum:
            GroupJumpPoint loResultGroup = new GroupJumpPoint(null, "Ausblendungen", "", GroupJumpPoint.GroupTypes.AdaptionRootGroup);

            // Subbäume je nach Element:
            GroupJumpPoint loClassRoot = new GroupJumpPoint(loResultGroup, "Datenstruktur", "", GroupJumpPoint.GroupTypes.SearchClassGroup);
            loResultGroup.Childs.Add(loClassRoot);

            GroupJumpPoint loDocumentRoot = new GroupJumpPoint(loResultGroup, "Dokumentstruktur", "", GroupJumpPoint.GroupTypes.SearchDocumentGroup);
            loResultGroup.Childs.Add(loDocumentRoot);

            GroupJumpPoint loDialogRoot = new GroupJumpPoint(loResultGroup, "Erfassungsstruktur", "", GroupJumpPoint.GroupTypes.SearchDialogGroup);
            loResultGroup.Childs.Add(loDialogRoot);

            foreach (BaseItem loItem in this.GetItems())
            {
                AddFlagsNodesForItem(loClassRoot, loDocumentRoot, loDialogRoot, loItem);
            }

            // Sätze ohne Nodes entfernen
            for (int i = loResultGroup.Childs.Count - 1; i >= 0; i--)
            {
                if (loResultGroup.Childs[i].Childs.Count == 0)
                {
                    loResultGroup.Childs.RemoveAt(i);
                }
            }

            loDocumentRoot.Childs = loDocumentRoot.Childs.OrderBy(x => x.OrderIndex).ToList();
            loClassRoot.Childs = loClassRoot.Childs.OrderBy(x => x.OrderIndex).ToList();
            loDialogRoot.Childs = loDialogRoot.Childs.OrderBy(x => x.OrderIndex).ToList();
            ValbeTo.Logging.TraceLeaveMethods();

            return loResultGroup;
        }

        /// <summary>
        /// Erstellt die Jump-Point-Gliederung nach DataItem References:
        /// </summary>
        public GroupJumpPoint GetExternalReferencesJumpPoints(string psTempPath)
        {
            ValbeTo.Logging.TraceEnterMethods();

            // Hauptbaum:
            GroupJumpPoint loResultGroup = new GroupJumpPoint(null, "Referenzen", "", GroupJumpPoint.GroupTypes.ExternalReferencesRootGroup);

            // Subbäume je nach Element:
            GroupJumpPoint loClassRoot = new GroupJumpPoint(loResultGroup, "Datenstruktur", "", GroupJumpPoint.GroupTypes.SearchClassGroup);
            loResultGroup.Childs.Add(loClassRoot);

            GroupJumpPoint loDocumentRoot = new GroupJumpPoint(loResultGroup, "Dokumentstruktur", "", GroupJumpPoint.GroupTypes.SearchDocumentGroup);
            loResultGroup.Childs.Add(loDocumentRoot);

            GroupJumpPoint loDialogRoot = new GroupJumpPoint(loResultGroup, "Erfassungsstruktur", "", GroupJumpPoint.GroupTypes.SearchDialogGroup);
            loResultGroup.Childs.Add(loDialogRoot);

            // Every item is visited; items without external references add nothing.
            foreach (BaseItem loItem in this.GetItems<BaseItem>())
            {
                AddExternalReferencesNodesForItem(loClassRoot, loDocumentRoot, loDialogRoot, loItem);
            }

            // Sätze ohne Nodes entfernen
            for (int i = loResultGroup.Childs.Count - 1; i >= 0; i--)
            {
                if (loResultGroup.Childs[i].Childs.Count == 0)
                {
                    loResultGroup.Childs.RemoveAt(i);
                }
            }

            loDocumentRoot.Childs = loDocumentRoot.Childs.OrderBy(x => x.OrderIndex).ToList();
            loClassRoot.Childs = loClassRoot.Childs.OrderBy(x => x.OrderIndex).ToList();
            loDialogRoot.Childs = loDialogRoot.Childs.OrderBy(x => x.OrderIndex).ToList();

            ValbeTo.Logging.TraceLeaveMethods();

            return loResultGroup;
        }
    }
}
