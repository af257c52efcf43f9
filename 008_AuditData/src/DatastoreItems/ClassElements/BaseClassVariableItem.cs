/*
 * Abstract base for the typed variable items. Each item holds one runtime answer in an optional
 * ClassVariableAssignment and passes it to the expression evaluator. Each subclass checks its
 * fallback NotAssignedValue, registers a property named by GetEvaluatorMethodName, and pushes the
 * current value in SetValueToExpressionEvaluator, keeping any failure in LastSetValueException.
 * ValueDisplayString takes a format from the displaying tree node and hands it to
 * ValueFormatedString, which turns a stored error, the assignment, the fallback or a missing
 * answer into text. CalcDynamicProperties derives the IsIn… and input flags from the item's
 * references, screens and matrix membership.
 */
using System;
using System.Collections.Generic;
using ExpressionEvaluator;
using ExpressionEvaluator.Deklarations.Classes;
using ExpressionEvaluator.Deklarations.Properties;
using ExpressionEvaluator.Variables;
using System.Xml.Serialization;
using System.ComponentModel;
using System.Windows.Forms;
using AuditData.TreeNodes;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Branches;
using ValbeTo;
using AuditData.CustomAttributes;



namespace AuditData.DatastoreItems.ClassElements
{
	/// <summary>
	/// XmlInclude names the four concrete subclasses, so an XmlSerializer working against this
	/// abstract type can write and read each of them.
	/// </summary>
	[Serializable()]
    [XmlInclude(typeof(BooleanVariableItem))]
    [XmlInclude(typeof(DateTimeVariableItem))]
    [XmlInclude(typeof(NumericVariableItem))]
    [XmlInclude(typeof(StringVariableItem))]
	public abstract class BaseClassVariableItem : BaseClassElementItem
	{

		#region  Eigenschaften - DesignTime

		private string _NullButtonCaption = "Nicht zutreffend";
		/// <summary>
		/// ValueFormatedString returns this text for an assignment flagged IsNull.
		/// </summary>
		private string _NullDisplayText = "NULL";
		private string _DefaultValue = "";

		private bool _IsNullable = false;


		#endregion


        private string _ValueModifyWinLogin = "";

		#region  Variablen für RunTime

		private DateTime _ValueModifyDateTime;

		/// <summary>
		/// Null means no answer. IsAssigned is derived only from this reference, so setting it to
		/// null sends the item back to its fallback or unanswered state.
		/// </summary>
		private ClassVariableAssignment _Assignment = null;	

		// Der letzte Fehler wird zwischengespeichert, damit Fehler bei
		// der Wertvergabe, die nut zu Laufzeit festgestellt werden
		// in der TreeView dargestellt werden koennen!
		private Exception _LastSetValueException = null;

		private double _PredictedEffortHours;
		private double _ActualEffortHours;
        /// <summary>
        /// Fallback text used while no assignment exists. Any non-empty text makes the item
        /// optional (see IsOptional), and each subclass parses it by its own type.
        /// </summary>
        private string _NotAssignedValue=string.Empty;


		private bool _IsImportAssigned;
		private string _ImportInfo;
        private string _ImportSourceWinLogin;
        private DateTime _ImportSourceModifyDate;

		private int _ValueChangeUpdateInterval;

        private bool _IsInDocument;
        private bool _IsInMatrix;
        private bool _IsInDialogs;
        private bool _IsInputActivated;
        private bool _IsInputNeededWhenActive;
		
		#endregion
		
		
        
        
        public abstract bool HasTestValue();
        public abstract List<String> GetDeclarationErrors();
        public abstract bool HasValidValue();
       
		/// <summary>
		/// Runtime only and excluded from XML. Subclasses clear it at the start of
		/// SetValueToExpressionEvaluator and set it on failure. While it is set,
		/// ValueFormatedString returns its message instead of any value.
		/// </summary>
		[XmlIgnore()]
		public Exception LastSetValueException
		{
			get
			{
				return _LastSetValueException;
			}
			set
			{
				_LastSetValueException = value;
			}
		}

        public double PredictedEffortHours
        {
            get
            {
                return _PredictedEffortHours;
            }
            set
            {
                _PredictedEffortHours = value;
            }
        }

        public double ActualEffortHours
        {
            get
            {
                return _ActualEffortHours;
            }
            set
            {
                _ActualEffortHours = value;
            }
        }

        protected BaseClassVariableItem()
            : base()
        {
        }

        /// <summary>
        /// Builds the evaluator property name: "PROP_" plus the key text with every hyphen replaced
        /// by an underscore. For example, key text "a1-b2" gives "PROP_a1_b2". Each subclass's
        /// RegisterToExpressionEvaluator uses this name.
        /// </summary>
        public override string GetEvaluatorMethodName()
        {
            return "PROP_" + this.Key.ToString().Replace("-", "_");
        }

		/// <summary>
		/// "0" or "nein" in any case gives false, and "1" or "ja" in any case gives true. Anything
		/// else goes to Convert.ToBoolean, which accepts "true"/"false" in any case and throws
		/// FormatException otherwise. value must not be null, because Equals is called on it first.
		/// </summary>
		protected bool StringToBoolean(string value)
		{
            //Nachdem in der ClassVariableGrid-Combobox "Nein, Ja" als Array-Einträge anstatt mit "0;1" DTDef gespeichert und "Nein,Ja" nicht erkannt wird,
            //Behandlung von Nein und Ja mit in den Code aufgenommen
            if (value.Equals("0") || value.ToLower().Equals("nein"))
            {
                return false;
            }
            else
            {
                if (value.Equals("1") || value.ToLower().Equals("ja"))
                {
                    return true;
                }
                else
                {
                    return Convert.ToBoolean(value);
                }
            }
		}

		/// <summary>
		/// First match wins: a stored evaluator error, then an assignment flagged IsNull, then an
		/// assigned value, then the fallback NotAssignedValue, and finally "{Nicht beantwortet}".
		/// psFormat is spliced into the composite format "{0:" + psFormat + "}". A format that
		/// breaks that syntax is caught and returned as "Laufzeitfehler: " text instead of being
		/// thrown.
		/// </summary>
		public override string ValueFormatedString(string psFormat)
		{
            string lsResult = null;
            Logging.TraceEnterMethods();

			// Returning here hides any value until the next evaluator update clears the error.
			if ((LastSetValueException != null))
			{
				return LastSetValueException.Message;
			}
			
			if (IsAssigned)
			{
				if (this.Assignment.IsNull)
				{
					lsResult = this.NullDisplayText;
				}
				else if (this.HasValidValue())
				{
					if (this.Assignment.Value == null)
					{
						lsResult = "";
					}
                    else if (this is BooleanVariableItem)
                    {
                        Boolean bool1 = Convert.ToBoolean(this.Assignment.Value);
                        lsResult =  Convert.ToString(bool1? "Ja":"Nein");
                    }
                    else if (string.IsNullOrEmpty(psFormat))
                    {
                        lsResult = this.Assignment.Value.ToString();
                    }
                    else
                    {
                        try
                        {
                            // Example: a decimal 3 with psFormat "0.00" gives "3.00", using the
                            // current culture's decimal separator.
                            lsResult = String.Format("{0:" + psFormat + "}", this.Assignment.Value);
                        }
                        catch (Exception ex)
                        {
                            lsResult = "Laufzeitfehler: " + ex.Message;
                        }
                    }
				}
				else
				{
                    lsResult = "{Ungültiger Wert}";
				}
			}
			else if (this.IsOptional())
			{
				// The fallback is stored as text, so Boolean fallbacks go through StringToBoolean;
				// for example "1" shows "Ja". Unparsable text shows the bare exception message,
				// without the "Laufzeitfehler" prefix.
				if (this is  BooleanVariableItem)
				{
					try
					{
                        Boolean bool1 = Convert.ToBoolean(this.StringToBoolean(this.NotAssignedValue));
                        lsResult =  Convert.ToString(bool1? "Ja":"Nein");
					}
					catch (Exception ex)
					{
                        lsResult = ex.Message;
					}
				}
				else
				{
                    // Without a format the fallback text is shown unchanged. With a format,
                    // numeric and date fallbacks are first converted using the current culture, so
                    // numeric and date format codes take effect.
                    if (string.IsNullOrEmpty(psFormat))
                    {
                        lsResult = this.NotAssignedValue;
                    }
                    else if (this is NumericVariableItem)
                    {
                        try
                        {
                            lsResult = String.Format("{0:" + psFormat + "}", Convert.ToDecimal(this.NotAssignedValue));

                        }
                        catch (Exception ex)
                        {
                            lsResult = "Laufzeitfehler: " + ex.Message;
                        }

                    }
                    else if (this is DateTimeVariableItem)
                    {
                        try
                        {
                            lsResult = String.Format("{0:" + psFormat + "}", Convert.ToDateTime(this.NotAssignedValue));

                        }
                        catch (Exception ex)
                        {
                            lsResult = "Laufzeitfehler: " + ex.Message;
                        }
                    }
                    else
                    {
                        try
                        {
                            lsResult = String.Format("{0:" + psFormat + "}", this.NotAssignedValue);
                        }
                        catch (Exception ex)
                        {
                            lsResult = "Laufzeitfehler: " + ex.Message;

                        }
                    }
				}
			}
			else
			{
                lsResult = "{Nicht beantwortet}";
			}

            Logging.TraceLeaveMethods();
            return lsResult;
		}

		/// <summary>
		/// Format lookup: first the displaying node's own ValueFormat, then the ValueFormat of the
		/// item's declaration node. A null node, or one that is not a BaseClassElementNode, leaves
		/// the format empty, which ValueFormatedString treats as no format. The fallback step casts
		/// the declaration node to BaseClassElementNode.
		/// </summary>
		public override string ValueDisplayString(BaseNode poDisplayNode)
		{
            string lsResult = null;

            Logging.TraceEnterMethods();

            // Mögliche Darstellung des Labels einalten
            lsResult = "";
            if ((poDisplayNode != null))
            {
                if (poDisplayNode is BaseClassElementNode)
                {
                    //ggf. wurde eine spezielle Darstellung im Knoten gesetzt.
                    lsResult = ((BaseClassElementNode)poDisplayNode).ValueFormat;
                    if (string.IsNullOrEmpty(lsResult))
                    {
                        //ggf. auf die Darstellung des Deklarationsknoten zurückfallen
                        lsResult = ((BaseClassElementNode)poDisplayNode.Item.DeclarationNode).ValueFormat;
                    }
                }
            }

            lsResult = this.ValueFormatedString(lsResult);
            
            Logging.TraceLeaveMethods();
			return lsResult;
			
		}



		/// <summary>
		/// Optional means a fallback exists, i.e. any non-empty NotAssignedValue, including text
		/// made only of spaces. With a null or empty fallback, an unassigned item counts as
		/// unanswered.
		/// </summary>
		public bool IsOptional()
		{
			if (!string.IsNullOrEmpty(this.NotAssignedValue))
			{
				return true;
			}
			else
			{
				return false;
			}

		}
 

        /// <summary>
        /// Collects the parent of every reference node whose parent is a ScreenNode, in the order
        /// of References.Values. A screen holding several references appears once per reference.
        /// With no references the list is empty.
        /// </summary>
        public List<ScreenNode> xGetScreenNodes()
        {

            List<ScreenNode> loResult = new List<ScreenNode>();

            foreach (BaseNode loTmpRefNode in NodesRefHandler.References.Values)
            {
                //Wenn der Eingabe-reference ein ScreenNode ist
                if (loTmpRefNode.ParentNode is ScreenNode)
                {
                    loResult.Add((ScreenNode)loTmpRefNode.ParentNode);
                }

            }

            return loResult;

        }


        /// <summary>
        /// Returns the first collected screen whose if-chain is active for the node. Returns null
        /// when there are no screens or none is active.
        /// </summary>
        public ScreenNode xGetActiveInputScreen()
        {
            List<ScreenNode> loScreenNodes = xGetScreenNodes();

            if (loScreenNodes.Count == 0)
            {
                return null;
            }

            foreach (ScreenNode loScreenNode in loScreenNodes)
            {
                if (loScreenNode.IsIfChainActiveForNode())
                {
                    return loScreenNode;
                }
            }

            return null;
        }


        #region Eigenschaften - DesignTime
        /// <summary>
        /// Intervall in ms, nach diesem Ablauf
        /// ein Event abgesetzt wird, ohne vorher
        /// eine Wertänderung abzuwarten. 
        /// 0 = WertÄnderungsaufrufe werden ohne
        /// Verzögerung verarbeitet, Events treten
        /// nur bei Änderungen auf.
        /// </summary>
        [MultiEditEnabled()]
        public int ValueChangeUpdateInterval
        {
            get
            {
                return _ValueChangeUpdateInterval;
            }
            set
            {
                _ValueChangeUpdateInterval = value;
            }
        }
        [MultiEditEnabled()]
		public string NotAssignedValue
		{
			get
			{
				return _NotAssignedValue;
			}
			set
			{
				_NotAssignedValue = value;
			}
		}

        [MultiEditEnabled()]
        public bool IsImportAssigned
        {
            get
            {
                return _IsImportAssigned;
            }
            set
            {
                _IsImportAssigned = value;
            }
        }

        [MultiEditEnabled()]
        public string ImportInfo
        {
            get
            {
                return _ImportInfo;
            }
            set
            {
                _ImportInfo = value;
            }
        }

        public string ImportSourceWinLogin
        {
            get
            {
                return _ImportSourceWinLogin;
            }
            set
            {
                _ImportSourceWinLogin = value;
            }
        }

        public DateTime ImportSourceModifyDate
        {
            get
            {
                return _ImportSourceModifyDate;
            }
            set
            {
                _ImportSourceModifyDate = value;
            }
        }

        [MultiEditEnabled()]
		public string DefaultValue
		{
			get
			{
				return _DefaultValue;
			}
			set
			{
				_DefaultValue = value;
			}
		}

        public ClassVariableAssignment Assignment
        {
            get
            {
                return _Assignment;
            }
            set
            {
                _Assignment = value;
            }
        }
		
        [MultiEditEnabled()]
		public string NullButtonCaption
		{
			get
			{
				return _NullButtonCaption;
			}
			set
			{
				_NullButtonCaption = value;
			}
		}

        [MultiEditEnabled()]
		public string NullDisplayText
		{
			get
			{
				return _NullDisplayText;
			}
			set
			{
				_NullDisplayText = value;
			}
		}

        [MultiEditEnabled()]
		public bool IsNullable
		{
			get
			{
				return _IsNullable;
			}
			set
			{
				_IsNullable = value;
			}
		}
		#endregion

		


        /// <summary>
        /// True whenever an assignment object exists, even one flagged IsNull or holding a null
        /// Value. ValueFormatedString tells those cases apart.
        /// </summary>
        public bool IsAssigned
		{
			get
			{
				if (Assignment == null)
				{
					return false;
				}
				else
				{
					return true;
				}
			}
		}
        // Datum und Uhrzeit, wann der Wert geändert wurde
        public DateTime ValueModifyDateTime
        {
            get
            {
                return _ValueModifyDateTime;
            }
            set
            {
                _ValueModifyDateTime = value;
            }
        }
        //Windows Login, wer der Wert geändert hat
        public string ValueModifyWinLogin
        {
            get
            {
                return _ValueModifyWinLogin;
            }
            set
            {
                _ValueModifyWinLogin = value;
            }
        }

        public bool IsInDocument
        {
            get
            {
                return _IsInDocument;
            }
            set
            {
                _IsInDocument = value;
            }
        }

        public bool IsInMatrix
        {
            get
            {
                return _IsInMatrix;
            }
            set
            {
                _IsInMatrix = value;
            }
        }

        public bool IsInDialogs
        {
            get
            {
                return _IsInDialogs;
            }
            set
            {
                _IsInDialogs = value;
            }
        }


        public bool IsInputActivated
        {
            get
            {
                return _IsInputActivated;
            }
            set
            {
                _IsInputActivated = value;
            }
        }

        /// <summary>
        /// If the variable is used in a  wildcard screen, where both input fields and output fields are shown simultanously, 
        /// it must be ensured that both versions are displayed equally.
        /// Therefore in the frmParameterTree, all nodes are checked if one reference of the variable row is marked as IsInputNeededWhenActive.
        /// In that cases, the nodes are shown even if the node self does not have the IsInputNeededWhenActive flag set
        /// Morover, in the screens.grid, the inputfield does also change as soon as the a output version becomes an input version.
        /// </summary>
        public bool IsInputNeededWhenActive
        {
            get
            {
                return _IsInputNeededWhenActive;
            }
            set
            {
                _IsInputNeededWhenActive = value;
            }
        }

        /// <summary>
        /// A node rooted in the document tree counts directly. A node rooted in a parameter tree
        /// counts if any reference of the function item that owns that tree leads into the
        /// document, checked recursively. Any other root gives false. Example: a variable
        /// referenced in function F's parameter tree, where F itself is referenced in the document,
        /// gives true after one recursion step.
        /// </summary>
        private bool RecIsUsedInDocument(BaseNode poNode)
        {

            if (poNode.RootNode is DocumentTreeRootNode)
            {
                return true;
            }
            else if (poNode.RootNode is ParameterTreeRootNode)
            {
                var loTreeRootNode = (ParameterTreeRootNode)poNode.RootNode;
                foreach (var loTmpRefNode in ((BaseClassFunctionItem)loTreeRootNode.Tree.TreeHolder).NodesRefHandler.References.Values)
                {
                    if (RecIsUsedInDocument(loTmpRefNode))
                    {
                        return true;
                    }
                }

            }

            return false;
        }

        /// <summary>
        /// With pbIncludeStructureChanges, the structural flags are rebuilt first: IsInMatrix from
        /// the declaration node, then IsInDocument and IsInputNeededWhenActive from document use.
        /// The activation part always runs and reads IsInMatrix. A call with false therefore relies
        /// on flags from an earlier structural pass, and in that case IsInDialogs is only ever set
        /// to true, never reset.
        /// </summary>
        public void CalcDynamicProperties(Boolean pbIncludeStructureChanges)
        {

            List<ScreenNode> loScreenNodes;
            if (pbIncludeStructureChanges)
            {

                // A null declaration node keeps the previous IsInMatrix. A declaration node of any
                // other type makes this cast throw.
                if( ((BaseClassVariableNode)DeclarationNode) != null )
                
                {
                    IsInMatrix = ((BaseClassVariableNode)DeclarationNode).IsInMatrix();
                }

                IsInDialogs = false;
                IsInDocument = false;
                IsInputNeededWhenActive = false;
                // One reference that reaches the document is enough, so the loop stops at the
                // first.
                foreach (var loTmpRefNode in this.NodesRefHandler.References.Values)
                {
                    if (RecIsUsedInDocument(loTmpRefNode))
                    {
                        IsInDocument = true;
                        IsInputNeededWhenActive = true;
                        break;
                    }
                }

            }

            IsInputActivated = false;
            loScreenNodes = xGetScreenNodes();

            //Ermitteln, ob die Variable als nicht in Matrix eingebettet ist und falls ja, ob es einen freizuschaltenden Screen-Node gibt
            if (loScreenNodes.Count>0)
            {
                // Any screen use marks the variable as in dialogs and needing input, whatever the
                // document check found. Input is activated as soon as one screen's if-chain is
                // active, and the method returns there.
                IsInputNeededWhenActive = true;
                IsInDialogs = true;
                foreach (var loScreenNode in loScreenNodes)
                {
                    if (loScreenNode.IsIfChainActiveForNode())
                    {
                        IsInputActivated = true;
                        return;
                    }
                }
            }
            else
            {
                //Ansonsten ist sie immer aktiv, wenn die Variable in Matrix ist!
                if (IsInMatrix)
                {
                    IsInputActivated = true;
                }
            }
        }
    }
}
