using System;
using NLog;
using ExpressionEvaluator;
using ExpressionEvaluator.Deklarations.Classes;
using System.Xml.Serialization;

namespace AuditData.DatastoreItems.Branches
{

    /// <summary>
    /// Class outline item; it registers itself with the expression evaluator under a name built
    /// from its key and can report its path of parent classes.
    /// </summary>
    [Serializable()]
    public sealed class ClassItem : BaseItem
    {

        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        private static Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Horizontal is 0 and is the default; the numeric values are what a serialized enum
        /// stores.
        /// </summary>
        public enum MatrixSetOrientations : int
        {
            Horizontal,
            Vertical
        }

        /// <summary>
        /// Comma-separated names; null means no implicit substructures are listed.
        /// </summary>
        private string _DatasetMappingNames;
        private string _MatrixValueSet;
        private MatrixSetOrientations _MatrixSetOrientation = MatrixSetOrientations.Horizontal;
        /// <summary>
        /// Only relevant when MatrixSetOrientation is Vertical.
        /// </summary>
        private string _MatrixGroup;

        /// <summary>
        /// default Konstruktor für XML-Serialisierung
        /// </summary>
        public ClassItem() : base()
        {
        }

        /// <summary>
        /// bei DTL-Berichten, die untergeordneten Strukturen die aus der DTL implizit angelegt werden sollen
        /// komma-getrennte Liste, Bsp.: DETAIL.TABBOGEN, DETAIL.FEHLER, ...
        /// </summary>
        [CustomAttributes.MultiEditEnabled()]
        public string DatasetMappingNames
        {
            get
            {
                return _DatasetMappingNames;
            }
            set
            {
                _DatasetMappingNames = value;
            }
        }

        // --------------------------------------------------
        // ---  Methods:                                  ---
        // --------------------------------------------------

        /// <summary>
        /// Returns the mapped TreeNode-Type for this datastore-item
        /// </summary>
        public override Type GetNodeType()
        {
            return typeof(TreeNodes.Branches.ClassNode);
        }

        /// <summary>
        /// Erstellt einen neuen BaseNode(ableitung) mit der Referenz auf dieses BaseItem(ableitung)
        /// </summary>
        public override TreeNodes.BaseNode CreateNewReferenceNode()
        {
            var oNode = new TreeNodes.Branches.ClassNode();
            // An empty Guid is passed to InitNewItemNode, so no specific key is supplied by this
            // call.
            return InitNewItemNode(oNode, default(Guid));
        }

        /// <summary>
        /// Gibt den Evaluator-statischen-Klassennamen zurück an dem man alle Funktionen mit 'CLS.xx'
        /// verwenden kann. Der Name ist eindeutig, weil die ObjectKey eindeutig ist
        /// </summary>
        public string GetEvaluatorClassName()
        {
            // The Guid's hyphens become underscores so the name is a single identifier; for
            // example, key 1a2b...-3c4d gives CLS_1a2b..._3c4d. The name is unique only as long as
            // Key is unique.
            return "CLS_" + Key.ToString().Replace("-", "_");
        }

        /// <summary>
        /// Registriert den Evaluator und alle Klassen die von diesem Datastoreitem für den Evaluator festgelegt werden
        /// </summary>
        /// <param name="poEvaluator"></param>
        public override SharedClass RegisterToExpressionEvaluator(Evaluator poEvaluator, SharedClass poEvaluatorClass)
        {
            // A new class declaration is built on every call, so calling this twice registers two
            // declarations under the same name.
            SharedClass ClassToReturn = new SharedClass(GetEvaluatorClassName());

            // A null parent class registers the class at the evaluator's top level; otherwise it
            // is nested under the given class.
            if (poEvaluatorClass is null)
            {
                poEvaluator.RegisterClassDeklaration(ClassToReturn);
            }
            else
            {
                poEvaluatorClass.RegisterClassDeklaration(ClassToReturn);
            }
            return ClassToReturn;
        }

        /// <summary>
        /// Name des Datastore-Elements, wenn kein Name definiert ist, wird stattdessen der Standardname der Klasse zurückgegeben
        /// </summary>
        /// <param name="pbDisplayItemType">
        /// wenn true wird der Typ des Elements auf deutsch zurückgegeben anstelle des Namens falls dieser definiert ist
        /// </param>
        public override string DisplayNameOrType(bool pbDisplayItemType = false)
        {
            string DisplayNameOrType = null;
            ValbeTo.Logging.TraceEnterMethods();
            // A blank Name, or a request for the type, yields the placeholder label.
            if (string.IsNullOrWhiteSpace(Name) | pbDisplayItemType)
            {
                DisplayNameOrType = "%Klasse";
            }
            else
            {
                DisplayNameOrType = Name;
            }

            ValbeTo.Logging.TraceLeaveMethods();
            return DisplayNameOrType;
        }

        /// <summary>
        /// gibt den Parent-Pfad dieser Klasse zurück, für die Verwendung in Anwenderformeln
        /// TOP.KAPITEL.PARENT[1].
        /// </summary>
        public string GetClassPath()
        {
            string GetClassPath = null;
            ValbeTo.Logging.TraceEnterMethods();
            GetClassPath = string.Empty;
            // Only the first reference whose parent is a ClassNode is used; the order of
            // References decides which one that is.
            foreach (var poRefNodeKVP in NodesRefHandler.References)
            {
                if (poRefNodeKVP.Value.ParentNode is TreeNodes.Branches.ClassNode)
                {
                    var oParentClassNode = (TreeNodes.Branches.ClassNode)poRefNodeKVP.Value.ParentNode;
                    // The path starts with the nearest parent class and then grows leftward. For
                    // parents A over B, it builds B first, then A.B.
                    GetClassPath = oParentClassNode.Item.GetDisplayableName();
                    // The walk stops at the first ancestor that is not a ClassNode, so the path
                    // holds only consecutive class ancestors.
                    while (oParentClassNode.ParentNode is TreeNodes.Branches.ClassNode)
                    {
                        oParentClassNode = (TreeNodes.Branches.ClassNode)oParentClassNode.ParentNode;
                        GetClassPath = oParentClassNode.Item.GetDisplayableName() + "." + GetClassPath;
                    }
                    // If no reference has a ClassNode parent, the result stays an empty string.
                    break;
                }
            }

            ValbeTo.Logging.TraceLeaveMethods();
            return GetClassPath;
        }

        /// <summary>
        /// Instanz vom NLog Logger
        /// </summary>
        protected override NLog.Logger moLogger
        {
            get
            {
                return _moLogger;
            }
        }

        /// <summary>
        /// definiert zu welchen Originalwerten der Datensätze(Values) die Matrixspalten angelegt werden
        /// (Reihenfolge ist massgeblich, immer zuerst nach dem tiefsten Value sortieren)
        /// 1;2;3;5;1;2;3;5;1;2;3;5;1;2;3;5;1;2;3;5;1;2;3;5;1;2;3;5;1;2;3;5
        /// </summary>
        [CustomAttributes.MultiEditEnabled()]
        public string MatrixValueSet
        {
            // Kept as raw text; the order of the values matters and is not checked here.
            get
            {
                return _MatrixValueSet;
            }
            set
            {
                _MatrixValueSet = value;
            }
        }

        /// <summary>
        /// gibt die Ausrichtung des Sets an, horizontal oder vertikal
        /// </summary>
        public MatrixSetOrientations MatrixSetOrientation
        {
            get
            {
                return _MatrixSetOrientation;
            }
            set
            {
                _MatrixSetOrientation = value;
            }
        }

        /// <summary>
        /// gibt die Datagroup an welche erzeugt werden soll (nur bei vertikalem Set relevant)
        /// </summary>
        [CustomAttributes.MultiEditEnabled()]
        public string MatrixGroup
        {
            get
            {
                return _MatrixGroup;
            }
            set
            {
                _MatrixGroup = value;
            }
        }
    }
}
