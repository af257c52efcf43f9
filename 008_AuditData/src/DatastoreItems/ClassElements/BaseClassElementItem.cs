using System;
using System.Xml.Serialization;
using ValbeTo;
using AuditData.Handler;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;

using ExpressionEvaluator.Variables;
using ExpressionEvaluator.Deklarations.Classes;
using ExpressionEvaluator.Deklarations.Methods;

namespace AuditData.DatastoreItems.ClassElements
{
	/// <summary>
	/// Base Class for all Class specific Items
	/// </summary>
	[Serializable,
	 XmlInclude(typeof(BaseClassVariableItem)),
	 XmlInclude(typeof(BaseClassFunctionItem))]
	public abstract class BaseClassElementItem : BaseItem
	{
		#region private functions
		/// <summary>
		/// Only set by SetupAfterCompileSuccess; nothing in this class sets it back to false.
		/// </summary>
		private bool _IsCallableInLatestAssembly;
		#endregion

		#region Constructor

		/// <summary>
		/// creates new instance of BaseClassElementItem
		/// </summary>
		protected BaseClassElementItem() : base()
		{
		}

		#endregion

		#region Overrides

		/// <summary>
		/// Zurücksetzen der Exceptions nach dem compilieren 
		/// </summary> 
		public override void SetupAfterCompileSuccess()
		{
			base.SetupAfterCompileSuccess();
			_IsCallableInLatestAssembly = true;
		}

		/// <summary>
		/// Get classpath of tree element
		/// </summary>
		/// <returns></returns>
		private string GetEvaluatorClassPath()
		{
			// The class path depends on which tree holds the declaration: class trees build a
			// path, while document and dialog trees use fixed names.
			if (this.DeclarationNode.RootNode is ClassTreeRootNode)
			{
				return ((ClassTreeRootNode)this.DeclarationNode.RootNode).GetClassPath(this, true);
			}
			else
			{
				if (this.DeclarationNode.RootNode is DocumentTreeRootNode)
				{
					return "DocumentElements";
				}

				if (this.DeclarationNode.RootNode is DialogTreeRootNode)
				{
					return "DialogElements";
				}

				// Any other root type throws, so GetExprEvalParmDef fails for items declared
				// elsewhere.
				throw new Exception("unerwartetes Root-Element!");
			}
		}

		/// <summary>
		/// gets definition of parameters
		/// </summary>
		/// <param name="psParameterName"></param>
		/// <returns></returns>
		internal AbstractMethod.ParamDefinition GetExprEvalParmDef(string psParameterName)
		{
			// Example: a document element with the key "a-b" and a DecimalVariable value gives the
			// type path "DocumentElements.FUNC_a_b" when it is a function.
			return new AbstractMethod.ParamDefinition(psParameterName,
												GetEvaluatorClassPath() + "." + GetEvaluatorMethodName(),
												GetExprEvalValueType());
		}

		/// <summary>
		/// Returns the formated string for a reference
		/// </summary>
		/// <returns></returns>
		public String ValueReferenceString(BaseClassElementNode poDisplayNode)
		{
			Logging.TraceEnterMethods();  // wenn TraceOn, dann wird ein Logeitrag geschrieben, wenn verlassen wird 
			string lsFormat = "";
			if (poDisplayNode != null && poDisplayNode != null)
			{
				// The node's own format wins; the declaration node's format is the fallback.
				lsFormat = poDisplayNode.ValueFormat;

				if (String.IsNullOrEmpty(lsFormat))
				{
					lsFormat = ((BaseClassElementNode)poDisplayNode.Item.DeclarationNode).ValueFormat;
				}
			}

			// Example: key K with format "N2" gives "<WERT:K|N2>"; with no format the text ends in
			// "|>".
			var lsReturnValue = "<WERT:" + this.Key.ToString() + "|" + lsFormat + ">";
			Logging.TraceLeaveMethods();  // wenn TraceOn, dann wird ein Logeitrag geschrieben, wenn verlassen wird 
			return lsReturnValue;
		}

		/// <summary>
		/// The value type and the method name together decide how the item appears inside the
		/// compiled evaluator.
		/// </summary>
		public abstract System.Type GetExprEvalValueType();
		public abstract String GetBaseValueTypeText();
		public abstract System.Type GetBaseValueType();
		public abstract String ValueFormatedString(string psFormat);
		public abstract string ValueDisplayString(BaseNode poDisplayNode);
		public abstract String GetEvaluatorMethodName();

		#endregion

		#region public Properties

		/// <summary>
		/// BaseClassFunctionItem Beschreibung
		/// </summary>
		public System.Boolean IsCallableInLatestAssembly
		{
			get
			{
				return _IsCallableInLatestAssembly;
			}
		}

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
		
		#endregion

		#region Logging

		private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		#endregion

	}

}
