using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using ValbeTo;
using AuditData.TreeNodes;
using ExpressionEvaluator.Deklarations.Methods;
using ExpressionEvaluator.Deklarations.Properties;

namespace AuditData.DatastoreItems.ClassElements
{
	/// <summary>
	/// Item of the String Variable
	/// </summary>
	[Serializable]
	public sealed class StringVariableItem : BaseClassVariableItem
	{
		#region private Variable

		/// <summary>
		/// When set, input is restricted to the entries of DefaultValueList.
		/// </summary>
		private bool _LimitToValueList;
		/// <summary>
		/// Entries are separated by ';', a single '&amp;' is dropped, and "&amp;&amp;" stands for a
		/// literal '&amp;'.
		/// </summary>
		private string _DefaultValueList = "";
		private bool _AllowLinebreak;
		private bool _AllowEmptyString;
		private bool _InputMultiLine;
		private bool _ValueListAsDropdown;

		#endregion

		#region Constructor

		/// <summary>
		/// creates new instance of StringVariableItem
		/// </summary>
		public StringVariableItem() : base()
		{
		}

		#endregion

		#region Overrides

		/// <summary>
		/// returns true if the item has a valid value
		/// </summary>
		/// <returns></returns>
		public override bool HasValidValue()
		{
			bool lbReturn = false;
			lbReturn = false;

			// An unassigned value is never valid, even when empty strings are allowed.
			if (this.IsAssigned)
			{
				// With AllowEmptyString set, any assignment counts as valid, including null.
				if( AllowEmptyString)
				{
					return true;
				}
				// Otherwise a value that is only whitespace counts as missing.
				if (this.Assignment.Value != null
					&& !string.IsNullOrEmpty(Convert.ToString(this.Assignment.Value).Trim())
					)
				{
					return true;
				}
			}
			// in allen anderen Fällen ist kein valide Eingabe vorhanden!!
			return lbReturn;
		}

		/// <summary>
		/// Returns a list of declaration errors which should be shown before return the new assembly
		/// </summary>
		/// <returns></returns>
		public override System.Collections.Generic.List<string> GetDeclarationErrors()
		{
			List<string> lkErrorColl = null;
			lkErrorColl = new List<string>();
			if (this.LimitToValueList)
			{
				// wenn "nur aus Auswahlliste"
				if (string.IsNullOrEmpty(this.DefaultValueList.Trim()))
				{
					lkErrorColl.Add("Auswahlliste nicht gesetzt!");
				}
				else if (string.IsNullOrEmpty(this.DefaultValue.Trim()))
				{
					lkErrorColl.Add("Vorbelegung muss gesetzt werden, wenn auf Auswahlliste eingeschränkt wird!");
				}
				else
				{
					// Example: the list "A&&B;&Yes" gives the entries "A&B" and "Yes", which are
					// then compared exactly and case-sensitively against DefaultValue.
					string[] lsValueArray = this.DefaultValueList.Split(';');
					bool lbFoundInList = false;
					
					foreach(string lsValue in lsValueArray)
					{
						// "&&" is moved aside as "%%" first so the single-'&' removal cannot eat
						// it; an entry that itself contains "%%" is also turned into '&'.
						if (lsValue.Replace("&&", "%%").Replace("&", "").Replace("%%", "&").Equals(this.DefaultValue))
						{
							lbFoundInList = true;
							break;
						}
					}

					if(lbFoundInList == false)
					{
						lkErrorColl.Add("Vorbelegung muss einem Eintrag der Auswahlliste entsprechen, wenn auf Auswahlliste eingeschränkt wird!");
					}
				}
			}
			return lkErrorColl;
		}

		/// <summary>
		/// Returns BaseValue type of Variable - primitive .Net type of Assigned value
		/// </summary>
		/// <returns></returns>
		public override Type GetBaseValueType()
		{
			return typeof(String);
		}

		/// <summary>
		/// Returns BaseValue text of Variable - a human readable value type
		/// </summary>
		/// <returns></returns>
		public override string GetBaseValueTypeText()
		{
			return "Text";
		}

		/// <summary>
		/// gets the type of the value
		/// </summary>
		/// <returns></returns>
		public override System.Type GetExprEvalValueType()
		{
			return typeof(ExpressionEvaluator.Variables.StringVariable);
		}

		/// <summary>
		/// gets the type of the node
		/// </summary>
		/// <returns></returns>
		public override System.Type GetNodeType()
		{
			return typeof(TreeNodes.ClassElements.StringVariableNode);
		}

		/// <summary>
		/// //  creates a new node of the item - overwrite
		/// </summary>
		/// <returns></returns>
		public override BaseNode CreateNewReferenceNode()
		{
			return this.InitNewItemNode(new TreeNodes.ClassElements.StringVariableNode(), Guid.Empty);
		}

		/// <summary>
		/// Registers the property to the ExpressionEvaluator Class
		/// </summary>
		/// <param name="poEvaluator"></param>
		/// <param name="poEvaluatorClass"></param>
		/// <returns></returns>
		public override ExpressionEvaluator.Deklarations.Classes.SharedClass RegisterToExpressionEvaluator(
				ExpressionEvaluator.Evaluator poEvaluator,
				ExpressionEvaluator.Deklarations.Classes.SharedClass poEvaluatorClass)
		{

			//	Eigenschaften Hinzufügen
			poEvaluatorClass.RegisterPropertyDeklaration(new ExpressionEvaluator.Deklarations.Properties.StringProperty(GetEvaluatorMethodName()));
			// A variable is registered as a property rather than a method, under the same name
			// from GetEvaluatorMethodName.
			return poEvaluatorClass;
		}


		/// <summary>
		/// Sets the value of the item to the running ExpressionEvaluator
		/// </summary>
		public override void SetValueToExpressionEvaluator()
		{
			try
			{
				// wir gehen davon aus, dass beim ersten aufruf noch kein valid Evaluator existiert
				this.LastSetValueException = null;
				// Nothing is pushed before an assembly exists; a failure here is kept in
				// LastSetValueException instead of being thrown.
				if (AssemblyBuilder.RunningEvaluator != null && AssemblyBuilder.RunningEvaluator.HasAssembly() && AssemblyBuilder.CanItemInvoke(this))
				{
					//	Wert holen
					ExpressionEvaluator.Variables.StringVariable loEvaluatorPropertyVariable = (ExpressionEvaluator.Variables.StringVariable)AssemblyBuilder.CallVariableItem(this);
					if (IsAssigned)
					{
						//	Wert setzen
						loEvaluatorPropertyVariable.Value = this.Assignment.Value;
						// IsNull is copied separately from Value, so an assignment marked null
						// stays null in the evaluator.
						loEvaluatorPropertyVariable.IsNull = this.Assignment.IsNull;
					}
					else
					{
						if (IsOptional())
						{
							// An optional unassigned variable receives NotAssignedValue and is
							// never marked null.
							loEvaluatorPropertyVariable.Value = NotAssignedValue ;
							loEvaluatorPropertyVariable.IsNull = false;
						}
						else
						{
							// A mandatory unassigned variable is set to a null Value with IsNull
							// false; IsParamVariablesCompleted keeps dependent functions from
							// showing a result in that case.
							loEvaluatorPropertyVariable.Value = null;
							loEvaluatorPropertyVariable.IsNull = false;
						}
					}

				}
			}
			catch (Exception loException)
			{
				// The message is prefixed with "Laufzeitfehler" (runtime error) for display.
				this.LastSetValueException = new Exception("Laufzeitfehler: " + loException.Message);
			}
		}

		/// <summary>
		/// return display string for tree view and property window name info
		/// </summary>
		/// <param name="pbDisplayItemType">if true always item and no names are shown</param>
		/// <returns></returns>
		public override string DisplayNameOrType(bool pbDisplayItemType = false)
		{
			String lsReturnValue = null;
			Logging.TraceEnterMethods();  // wenn TraceOn, dann wird ein Logeitrag geschrieben, wenn verlassen wird 

			if (String.IsNullOrWhiteSpace(this.Name) || pbDisplayItemType)
			{
				lsReturnValue = "%Eingabe (alphanumerisch)";
			}
			else
			{
				lsReturnValue = this.Name;
			}
			Logging.TraceLeaveMethods();  // wenn TraceOn, dann wird ein Logeitrag geschrieben, wenn verlassen wird 
			return lsReturnValue;
		}

		public override bool HasTestValue()
		{
			// String input variables never report a test value.
			return false;
		}

		#endregion

		#region public functions

		/// <summary>
		/// StringVariableItem Beschreibung
		/// </summary>
		public bool LimitToValueList
		{
			get
			{
				return _LimitToValueList;
			}
			set
			{
				_LimitToValueList = value;
			}
		}

		public bool ValueListAsDropdown
		{
			get
			{
				return _ValueListAsDropdown;
			}
			set
			{
				_ValueListAsDropdown = value;
			}
		}

		/// <summary>
		/// StringVariableItem Beschreibung
		/// </summary>
		public string DefaultValueList
		{
			get
			{
				return _DefaultValueList;
			}
			set
			{
				_DefaultValueList = value;
			}
		}

		/// <summary>
		/// Gets or sets the allow Linebreak.
		/// </summary>
		/// <value>The allow Linebreak.</value>
		public bool AllowLinebreak
		{
			get
			{
				return _AllowLinebreak;
			}
			set
			{
				_AllowLinebreak = value;
			}
		}

		/// <summary>
		/// Gets or sets the allow empty string.
		/// </summary>
		/// <value>The allow empty string.</value>
		public bool AllowEmptyString
		{
			get
			{
				return _AllowEmptyString;
			}
			set
			{
				_AllowEmptyString = value;
			}
		}

		/// <summary>
		/// Gets or sets the multiline input.
		/// </summary>
		/// <value>The multiline input.</value>
		public bool TextMultiLine
		{
			// Exposed as TextMultiLine but stored in _InputMultiLine.
			get
			{
				return _InputMultiLine;
			}
			set
			{
				_InputMultiLine = value;
			}
		}

		#endregion

		/// <summary>
		/// Logger
		/// </summary>
		protected override NLog.Logger moLogger
		{
			get
			{
				return _moLogger;
			}
		}

		#region Logging

		private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		#endregion

	}

}
