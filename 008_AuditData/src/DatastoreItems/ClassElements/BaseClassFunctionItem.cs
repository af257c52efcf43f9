using System;
using System.ComponentModel;
using System.Xml.Serialization;
using ValbeTo;
using AuditData.TreeNodes;
using AuditData.DatastoreItems;
using AuditData.Handler;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;

namespace AuditData.DatastoreItems.ClassElements
{
	/// <summary>
	/// ítems the Standard Functions of the Excel
	/// </summary>
	[Serializable, XmlInclude(typeof(StringFunctionItem)), XmlInclude(typeof(BooleanFunctionItem)), XmlInclude(typeof(NumericFunctionItem)), XmlInclude(typeof(DateTimeFunctionItem))]
	public abstract class BaseClassFunctionItem : BaseClassElementItem
	{
		#region private Variable

		/// <summary>
		/// Holds the first failure caught while computing this function's result; while set,
		/// ValueFormatedFunctionString returns it as a runtime error string instead of evaluating
		/// again.
		/// </summary>
		private Exception _LastRuntimeMethodException;

		/// <summary>
		/// handler for the verification of function parameter 
		/// </summary>
		private ParameterTree _ParameterTreeHandler = null;

		/// <summary>
		/// the infix expression text
		/// </summary>
		private String _FunctionText = System.String.Empty;

		/// <summary>
		/// the infix expression text formated for signature
		/// </summary>
		private String _FunctionTextSignature = System.String.Empty;

		#endregion

		#region Constructor

		/// <summary>
		/// creates new instance of ClassFunctionItem 
		/// </summary>
		protected BaseClassFunctionItem() : base()
		{
		}

		#endregion

		#region Destructor

		#endregion

		#region Logging

		#endregion

		#region Overrides

		/// <summary>
		/// Zurücksetzen der Exceptions nach dem compilieren 
		/// </summary> 
		public override void SetupAfterCompileSuccess()
		{
			// Clearing the stored runtime exception here is what allows a recompiled function to
			// be evaluated again; without it the old error text would keep showing.
			base.SetupAfterCompileSuccess();
			// auszuführen wenn compilieren geklappt hat 
			_LastRuntimeMethodException = null;
		}

		/// <summary>
		/// Returns the Method name within the Expression Evaluator
		/// </summary>
		/// <returns></returns>
		public override String GetEvaluatorMethodName()
		{
			// Example: a key "a1b2-c3" gives "FUNC_a1b2_c3", because hyphens cannot appear in an
			// evaluator method name.
			return "FUNC_" +
				   this.Key.ToString().Replace("-", "_");
		}

		/// <summary>
		/// This method traverces trough all child and parameter nodes of this function and checks if the function reference is anywhere in the node path - if yes it returns true else false
		/// </summary>
		/// <param name="poFunctionToCheck">Function Item to check for in all child and parameter nodes</param>
		/// <returns></returns>
		public bool HasCircularReferenceTo(BaseClassFunctionItem poFunctionToCheck)
		{
			// Only direct parameter children that are function nodes are followed; variable
			// parameters cannot form a cycle.
			bool lbHasCircularReference = false;
			lbHasCircularReference = false;

			// we check first of all if same function - if yes CircularRefference we don't need to traverse any more
			if (this.Key.Equals(poFunctionToCheck.Key))
			{
				// Matching keys count as a cycle, so calling this on the function itself always
				// returns true.
				return true;
			}

			// no circular reference found yet, let traverse through child and nodes to find any if there are any child nodes with a different function...
			if (_ParameterTreeHandler != null)
			{
				// The recursion has no visited set, so it relies on the parameter trees not
				// already containing a cycle.
				foreach (BaseClassElementNode child in _ParameterTreeHandler.RootNode.Nodes)
				{
					if (child is BaseClassFunctionNode)
					{
						// dealing with a child function - let's check again for circular
						lbHasCircularReference = ((BaseClassFunctionItem)child.Item).HasCircularReferenceTo(poFunctionToCheck);

						if (lbHasCircularReference)
						{
							// circularRef found - we don't need to look any further
							return true;
						}
					}
				}
			}

			return lbHasCircularReference;
		}

		/// <summary>
		/// Returns the value of the Result of the Item as string
		/// </summary>
		/// <returns></returns>
		public String ValueFormatedFunctionString(string psFormat, bool pbIncludeFunctionDefaults)
		{
			// The result strings are fixed markers in braces: {null}, {Antworten fehlen} (missing
			// answers), {Nicht kompiliert} (not compiled), or {Laufzeitfehler:...} (runtime
			// error).
			String lsReturnValue = null;
			Logging.TraceEnterMethods();  // wenn TraceOn, dann wird ein Logeitrag geschrieben, wenn verlassen wird 
			// A stored exception short-circuits before the trace leave call, so this path writes
			// no leave entry.
			if (_LastRuntimeMethodException != null)
			{
				return "{Laufzeitfehler:" + _LastRuntimeMethodException.Message + "}";
			}
			try
			{
				if (AssemblyBuilder.CanItemInvoke(this))
				{
					//even if parameter unset and incompleted - option "include default results" is set...
					if (IsParamVariablesCompleted() || pbIncludeFunctionDefaults)
					{
						// GetMethodResult catches its own exceptions and returns null, so a null
						// result here means a failure that was already recorded in
						// _LastRuntimeMethodException.
						ExpressionEvaluator.Variables.AbstractVariable loResult = this.GetMethodResult();
						if (loResult != null)
						{
							if (loResult.IsNull == true)
							{
								lsReturnValue = "{null}";
							}
							else if (this is BooleanFunctionItem)
							{
								// An IfItem with a boolean result shows empty text; a non-boolean
								// branch value is shown as its text instead of Ja/Nein.
								if (this is Branches.IfItem)
								{
									if (loResult.Value is bool)
									{
										lsReturnValue = "";
									}
									else
									{
										lsReturnValue = Convert.ToString(loResult.Value);
									}
								}
								else
								{
									// Other boolean functions show the German words Ja or Nein
									// instead of True or False.
									lsReturnValue = Convert.ToString(
										((Convert.ToBoolean(loResult.Value) == true) ? ("Ja") : ("Nein")));
								}
							}
							else if (string.IsNullOrEmpty(psFormat))
							{
								if (loResult.Value == null)
								{
									lsReturnValue = "";
								}
								else
								{
									lsReturnValue = loResult.Value.ToString();
								}
							}
							else
							{
								try
								{
									// The format goes straight into a composite format item, so
									// "N2" and the value 1234.5 give "1,234.50" under an English
									// culture; the current culture decides the separators.
									lsReturnValue = String.Format("{0:" + psFormat + "}", loResult.Value);
								}
								catch (FormatException loFormatException)
								{
									string lsException = loFormatException.Message;
									// An invalid format string is shown in place of the value, so
									// the user sees the format that failed.
									lsReturnValue = psFormat;
								}
							}
						}
						else
						{
							// in loResult stehen Daten einer Exception
							if (_LastRuntimeMethodException != null)
							{
								lsReturnValue = "{Laufzeitfehler:" + _LastRuntimeMethodException.Message + "}";
							}
							else
							{
								lsReturnValue = "{Laufzeitfehler:unerwarteter Fehler in der Funktion!}";
							}
						}
					}
					else
					{
						lsReturnValue = "{Antworten fehlen}";
					}
				}
				else
				{
					lsReturnValue = "{Nicht kompiliert}";
				}
			}
			catch (Exception loException)
			{
				lsReturnValue = "{Laufzeitfehler:" + loException.Message + "}";
				// Storing the exception makes every later call return this error until
				// SetupAfterCompileSuccess clears it.
				_LastRuntimeMethodException = loException;
			}
			Logging.TraceLeaveMethods();  // wenn TraceOn, dann wird ein Logeitrag geschrieben, wenn verlassen wird 
			return lsReturnValue;
		}

		/// <summary>
		/// Returns the value of the Result of the Item as string
		/// </summary>
		/// <returns></returns>
		public override String ValueFormatedString(string psFormat)
		{
			return this.ValueFormatedFunctionString(psFormat, false);
		}

		/// <summary>
		/// Returns the value of the Result of the Item as string in a representable form
		/// </summary>
		/// <returns></returns>
		public override string ValueDisplayString(BaseNode poDisplayNode)
		{
			return this.ValueFunctionDisplayString(poDisplayNode, false);
		}

		/// <summary>
		/// Returns the value of the Result of the Item as string in a representable form
		/// </summary>
		/// <returns></returns>
		public string ValueFunctionDisplayString(BaseNode poDisplayNode, bool pbIncludeFunctionDefaults)
		{
			Logging.TraceEnterMethods();  // wenn TraceOn, dann wird ein Logeitrag geschrieben, wenn verlassen wird 
			string lsFormat = "";
			if (poDisplayNode != null &&
				poDisplayNode is BaseClassElementNode)
			{
				// A format on the displaying node takes precedence; the declaration node's format
				// is only the fallback when that one is empty.
				lsFormat = ((BaseClassElementNode)poDisplayNode).ValueFormat;

				if (String.IsNullOrEmpty(lsFormat))
				{
					lsFormat = ((BaseClassElementNode)poDisplayNode.Item.DeclarationNode).ValueFormat;
				}
			}

			string lsReturnValue = ValueFormatedFunctionString(lsFormat, pbIncludeFunctionDefaults);
			Logging.TraceLeaveMethods();  // wenn TraceOn, dann wird ein Logeitrag geschrieben, wenn verlassen wird 
			return lsReturnValue;
		}

		/// <summary>
		/// returns true if all parameter variables have assigned values if optional or assigned values if mandatory
		/// </summary>
		/// <returns></returns>
		public bool IsParamVariablesCompleted()
		{
			// A function with no parameter tree counts as completed.
			bool lbIsAssigned = false;
			lbIsAssigned = true;
			if (this.ParameterTreeHandler != null)
			{
				foreach (BaseClassElementNode child in this.ParameterTreeHandler.RootNode.Nodes)
				{
					// A variable passes when it is assigned or optional; the first mandatory
					// unassigned variable stops the scan.
					if (child is BaseClassVariableNode)
					{
						BaseClassVariableItem loVariableItem = (BaseClassVariableItem)child.Item;
						if (loVariableItem.IsAssigned || loVariableItem.IsOptional())
						{
							// do Nothing , Value assigned or Optional
							continue;
						}
						else
						{
							// invalid Mandatory Value
							lbIsAssigned = false;
							break;
						}
					}
					else
					{
						// Nested functions are checked recursively, so a missing answer deep
						// inside a parameter function also makes this function incomplete.
						if (child is BaseClassFunctionNode)
						{
							lbIsAssigned = ((BaseClassFunctionItem)child.Item).IsParamVariablesCompleted();
							if (!lbIsAssigned)
							{
								break;
							}
						}
					}
				}
			}
			return lbIsAssigned;
		}

		#endregion

		#region public functions

		/// <summary>
		/// returns the result of the Excel-Type function
		/// </summary>
		/// <returns></returns>
		public abstract ExpressionEvaluator.Variables.AbstractVariable GetMethodResult();

		#endregion

		#region public Properties

		/// <summary>
		/// Plain auto-property that is serialized with the item.
		/// </summary>
		public bool IsExportResult
		{
			get;
			set;
		}

		/// <summary>
		/// Runtime state only; it is excluded from XML so a saved document does not carry old
		/// errors.
		/// </summary>
		[XmlIgnore]
		public Exception LastRuntimeMethodException
		{
			get
			{
				return _LastRuntimeMethodException;
			}
			set
			{
				_LastRuntimeMethodException = value;
			}
		}

		/// <summary>
		/// handler for the verification of function parameter 
		/// </summary>
		public ParameterTree ParameterTreeHandler
		{

			get
			{
				return _ParameterTreeHandler;
			}
			set
			{
				_ParameterTreeHandler = value;
			}
		}

		/// <summary>
		/// BaseClassFunctionItem Beschreibung
		/// </summary>
		[CategoryAttribute("Allgemein"),
		 BrowsableAttribute(true),
		 ReadOnlyAttribute(false),
		 DescriptionAttribute("Funktionsausdruck"),
		 DisplayName("Funktionsausdruck")]
		public String FunctionText
		{
			get
			{
				return _FunctionText;
			}
			set
			{
				_FunctionText = value;
			}
		}

		public String FunctionTextSignature
		{
			get
			{
				return _FunctionTextSignature;
			}
			set
			{
				_FunctionTextSignature = value;
			}
		}

		#endregion
	}

}
